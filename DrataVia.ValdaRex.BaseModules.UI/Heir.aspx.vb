' Renders, inside this module, the published content of another content item that the module's
' stored record points to. Page load reads that record by this control's ID and fetches the
' referenced published content. Nothing is rendered while the request is an edit or submit action.
' Otherwise the content is parsed into server controls, decrypted and shown only to permitted
' readers, or added as markup through AddContent. Duplication copies the inherited reference from
' a base record to a target record, creating or updating it.
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports System.Web.UI
Partial Public Class Heir1
    Inherits BaseModulesFactory

    Protected WithEvents inheritedcontent As System.Web.UI.WebControls.PlaceHolder

    ''' <summary>
    ''' This is Shared so the module identifier can be read without an instance, and ModuleGUID
    ''' returns the same value.
    ''' </summary>
    Public Shared Function GetGuid() As String
        Return ("2C302F8B-DB33-436c-9AF1-1DD00E9725C1")
    End Function

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return GetGuid()
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return ("heir")
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return ("heir.aspx")
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return (True)
        End Get
    End Property

    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean

        Management.Heir.Delete(ContentId)
        Return True

    End Function

    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean

        Dim BaseContent As ValueObjects.Heir
        Dim NewContent As ValueObjects.Heir

        'Copy Existing Data to Modified Data
        'Get Data for Base Version
        BaseContent = Management.Heir.GetInfo(BaseContentId)
        ' No base record means nothing is configured, so there is nothing to copy.
        If BaseContent Is Nothing Then
            Return True
        End If
        'Get Data for New Version, If already exists.
        NewContent = Management.Heir.GetInfo(NewContentId)
        If NewContent Is Nothing Then
            ' Does not already exist, create new item
            NewContent = New ValueObjects.Heir
            NewContent.ContentId = NewContentId
            ' Only the inherited content reference is copied; the new record keeps its own
            ' ContentId.
            NewContent.InheritedContentId = BaseContent.InheritedContentId
            ' A return value of 0 from Create is treated as failure.
            If Management.Heir.Create(NewContent) = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            ' Already Exists, therefore update.
            NewContent.InheritedContentId = BaseContent.InheritedContentId
            Return Management.Heir.Update(NewContent)
        End If


    End Function

    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String

        Return ""

    End Function

    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList

        Return Nothing

    End Function

    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean

        Return False

    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim Content As ValueObjects.Heir
        Dim PubContent As ValdaRex.ValueObjects.PublishedContent

        Content = Management.Heir.GetInfo(Me.ID)

        If Content Is Nothing OrElse Content.ContentId = 0 Then
            Exit Sub
        End If

        PubContent = ValdaRex.Management.Content.Published.GetInfo(Content.InheritedContentId)

        ' Rendering stops when the referenced item is missing or has ContentId 0, and also during
        ' edit or submit requests; in those cases ShowMe is never called.
        If PubContent Is Nothing OrElse (PubContent.ContentId = 0) OrElse (ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.Edit Or ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.Submit) Then
            Exit Sub
        End If

        ShowMe()
        If PubContent.Content.StartsWith("<WFC:") Then
            ' The Register directive maps the WFC tag prefix to the controls assembly, so
            ' ParseControl can resolve content that starts with a <WFC: tag.
            Dim RegisterString As String = "<%@ Register Assembly=""DrataVia.ValdaRex.Controls"" Namespace=""DrataVia.ValdaRex.Controls.Content"" TagPrefix=""WFC"" %>"
            Dim ohc As Object = Me.Page.ParseControl(RegisterString & PubContent.Content)
            ' The parsed control is named after the published item, so content ID 42 gives the ID
            ' Parsed_42.
            ohc.ID = "Parsed_" & CStr(PubContent.ContentId)
            Me.Controls.Add(ohc)
        ElseIf PubContent.Content.StartsWith("!@") Then
            ' For content beginning with !@, both the reader list and the content are decrypted.
            ' The role check on the decrypted readers then decides whether the decrypted content
            ' is added or HideMe is called.
            If PortalCore.Security.User.IsInRoles(Library.Encryption.Decrypt(PubContent.Readers), True, False) Then
                AddContent(Library.Encryption.Decrypt(PubContent.Content))
            Else
                HideMe()
            End If
        Else
            AddContent(PubContent.Content)
        End If

    End Sub

    Private Sub AddContent(ContentString As String)
        ' A string that already begins with a Register directive is parsed into controls named
        ' Parsed_ plus this control's ID; any other string is added unchanged as literal markup.
        If (ContentString.StartsWith("<%@ Register")) Then
            Dim ohc As Object = Me.Page.ParseControl(ContentString)
            ohc.ID = "Parsed_" & Me.ID
            Me.Controls.Add(ohc)
        Else
            Me.Controls.Add(New LiteralControl(ContentString))
        End If
    End Sub

End Class
