' User control that lists and edits the tags stored through Management.Tags for one item, keyed by
' the Identifier and Qualifier pair. The keys and other values live in ViewState so they survive
' postbacks, and the list fills once both keys are set. Adding a tag stores it at once when both
' keys are known. Otherwise the item is kept with value 0, the not-yet-stored mark that
' UpdateNewTags and btndel_Click rely on. Setting ViewURL or Readers rewrites that value on every
' stored tag for the pair.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class WFTags
    Inherits System.Web.UI.UserControl

#Region " Properties private "

    ''' <summary>
    ''' Kept in ViewState so Initialize does its setup only once across postbacks; a missing key
    ''' reads as False.
    ''' </summary>
    Private Property Initialized() As Boolean
        Get
            If Me.ViewState("Initialized") Is Nothing Then
                Return False
            Else
                Return CBool(Me.ViewState("Initialized"))
            End If
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState.Add("Initialized", value)
        End Set
    End Property

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Held in a field rather than ViewState, so it starts from this default on every request.
    ''' Initialize replaces it with the WFFramework.ServicePath setting when that setting is
    ''' non-empty.
    ''' </summary>
    Private _ServicePath As String = "/WFServices/"
    Public Property ServicePath() As String
        Get
            Return _ServicePath
        End Get
        Set(ByVal value As String)
            _ServicePath = value
        End Set
    End Property

    Public Property Identifier() As String
        Get
            If Me.ViewState("Identifier") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState("Identifier"))
            End If
        End Get
        Set(ByVal value As String)
            ' The stored tags load only once both keys are set. InitValues skips tags already
            ' listed, so a later load does not add the same tags again.
            Me.ViewState.Add("Identifier", value)
            If Qualifier <> "" Then
                Call InitValues()
            End If
        End Set
    End Property

    Public Property Qualifier() As String
        Get
            If Me.ViewState("Qualifier") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState("Qualifier"))
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("Qualifier", value)
            If Identifier <> "" Then
                Call InitValues()
            End If
        End Set
    End Property

    Public Property ViewURL() As String
        Get
            If Me.ViewState("ViewURL") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState("ViewURL"))
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("ViewURL", value)
            ' Existing tags are rewritten only if both keys are already set, so set Identifier and
            ' Qualifier before ViewURL for this to reach them.
            Call SetViewURL()
        End Set
    End Property

    Public Property Readers() As String
        Get
            If Me.ViewState("Readers") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState("Readers"))
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("Readers", value)
            ' Same ordering rule as ViewURL: with either key empty, no stored tag is changed, and
            ' the value only applies to tags created later.
            Call SetReaders()
        End Set
    End Property

#End Region

#Region " Public Methods "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs only on the first load; on postbacks the list items come back from ViewState.
        If Not Me.IsPostBack Then
            Call Initialize()
        End If
    End Sub

    Public Sub Initialize()
        If Not Initialized Then
            If Library.Settings.GetSetting("WFFramework.ServicePath", "") <> "" Then
                _ServicePath = Library.Settings.GetSetting("WFFramework.ServicePath", "")
            End If

            ' Clearing happens only on the first Initialize, so items added before it are dropped.
            Me.lsttags.Items.Clear()

            Me.Initialized = True
        End If
    End Sub

    ''' <summary>
    ''' Identifier is set before Qualifier, so the Qualifier setter triggers InitValues once both
    ''' are known. If a key already held a value, the first setter may load too, and the duplicate
    ''' check in InitValues keeps the second load from adding the same tags again.
    ''' </summary>
    Public Sub Initialize(ByVal parIdentifier As String, ByVal parQualifier As String)
        Call Initialize()
        Identifier = parIdentifier
        Qualifier = parQualifier
    End Sub

#End Region

#Region " Private Methods "

    Private Sub InitValues()

        If Identifier <> "" And Qualifier <> "" Then

            ' Each stored tag becomes a list item whose value is the tag Id as a string.
            Dim arr As ArrayList = Management.Tags.List("", Identifier, Qualifier)

            Dim tag As ValueObjects.Tags
            For i As Integer = 0 To arr.Count - 1
                tag = DirectCast(arr(i), ValueObjects.Tags)
                If Me.lsttags.Items.FindByValue(CStr(tag.Id)) Is Nothing Then
                    Me.lsttags.Items.Add(New ListItem(tag.Name, CStr(tag.Id)))
                End If
            Next

        End If

    End Sub

    Private Sub btnadd_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) _
    Handles btnadd.Click
        If Me.txttags.Text.Trim <> "" Then
            Me.txttags.Text = Me.txttags.Text.Trim
            'only if tag not already in the list
            For sel As Integer = 0 To Me.lsttags.Items.Count - 1
                ' The match is exact and case-sensitive against the trimmed text. A duplicate
                ' only empties the box.
                If Me.lsttags.Items(sel).Text = Me.txttags.Text Then
                    Me.txttags.Text = ""
                    Exit Sub
                End If
            Next
            ' Without both keys the tag cannot be stored, so the item keeps value "0" to mark it
            ' as pending.
            If Identifier = "" Or Qualifier = "" Then
                Me.lsttags.Items.Add(New ListItem(Me.txttags.Text, CStr(0)))
            Else
                Dim aTag As New ValueObjects.Tags
                With aTag
                    .Identifier = Identifier
                    .Name = Me.txttags.Text
                    .Qualifier = Qualifier
                    .Readers = Readers
                    .ViewURL = ViewURL
                End With
                ' The item is listed only when Create returns a positive number, and it takes
                ' aTag.Id as its value. The text box is cleared whether or not Create succeeds.
                If Management.Tags.Create(aTag) > 0 Then
                    Me.lsttags.Items.Add(New ListItem(aTag.Name, CStr(aTag.Id)))
                End If
            End If
            Me.txttags.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Reloads every stored tag for the pair and writes the new ViewURL back one tag at a time.
    ''' Pending items with value 0 are not touched here; they receive ViewURL when they are created.
    ''' </summary>
    Private Sub SetViewURL()

        If Identifier <> "" And Qualifier <> "" Then

            Dim arr As ArrayList = Management.Tags.List("", Identifier, Qualifier)

            Dim tag As ValueObjects.Tags
            For i As Integer = 0 To arr.Count - 1
                tag = DirectCast(arr(i), ValueObjects.Tags)
                tag.ViewURL = ViewURL
                Call Management.Tags.Update(tag)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Same as SetViewURL but for Readers.
    ''' </summary>
    Private Sub SetReaders()

        If Identifier <> "" And Qualifier <> "" Then

            Dim arr As ArrayList = Management.Tags.List("", Identifier, Qualifier)

            Dim tag As ValueObjects.Tags
            For i As Integer = 0 To arr.Count - 1
                tag = DirectCast(arr(i), ValueObjects.Tags)
                tag.Readers = Readers
                Call Management.Tags.Update(tag)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Creates a stored tag for each pending item whose value is 0, using the current keys, Readers
    ''' and ViewURL. The item's value is not changed afterwards.
    ''' </summary>
    Private Sub UpdateNewTags()
        For sel As Integer = 0 To Me.lsttags.Items.Count - 1
            If CDbl(Me.lsttags.Items(sel).Value) = 0 Then
                Dim aTag As New ValueObjects.Tags
                With aTag
                    .Identifier = Identifier
                    .Name = Me.lsttags.Items(sel).Text
                    .Qualifier = Qualifier
                    .Readers = Readers
                    .ViewURL = ViewURL
                End With
                Management.Tags.Create(aTag)
            End If

        Next

    End Sub

    Private Sub btndel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) _
    Handles btndel.Click
        ' Walks backwards so removing an item does not shift the indexes of items not yet visited.
        For sel As Integer = Me.lsttags.Items.Count - 1 To 0 Step -1
            If Me.lsttags.Items(sel).Selected = True Then
                ' Items with value 0 were never stored, so they are only removed from the list.
                If CDbl(Me.lsttags.Items(sel).Value) > 0 Then
                    Management.Tags.Delete(CInt(Me.lsttags.Items(sel).Value))
                End If
                Me.lsttags.Items.Remove(Me.lsttags.Items(sel))
            End If
        Next
    End Sub

#End Region

End Class

''' <summary>
''' Validators attached to this list read its SelectedValue property as the value to check.
''' </summary>
<ValidationProperty("SelectedValue")> _
Public Class MyList
    Inherits DropDownList
End Class
