' Edits the option items (title and value) of one control in a form's parameter XML file, and lets
' radio, combo and check controls link each item to another element of that file. CarregaItems
' reads the items into lstBoxSelect on the first request. The add, edit, move and delete handlers
' then change only the list box and the Dependency string, and btnOK_Click writes the whole list
' back to the file. Dependency, OldDependency, OldDependent and OldListItem survive postbacks
' through the custom view state, so an edit started in btnEditaItem_Click can be finished by
' btnOKItem_Click on a later request. Page_Load must resolve FormID, PortalID, AreaID and Controle
' first, because both file accesses build the file path from them.
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports System.Xml
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System.Linq

Namespace DrataVia.SelbeRa.UI
''' <summary>
''' Index 0 of ddlDependency is the placeholder inserted by TrataRegionalization, so SelectedIndex
''' &gt; 0 means a real target was chosen and Items.Count &gt; 1 means at least one target exists.
''' </summary>
Public Class FormsItems : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Backing fields for the public properties. Page_Load sets all four again on every request, so
    ''' they are not kept in view state.
    ''' </summary>
    Private intFormID As Integer
    Private intAreaID As Integer
    Private intPortalID As Integer
    Private strControle As String

    ''' <summary>
    ''' Glossary messages that TrataRegionalization loads on every request. That happens before any
    ''' click handler runs, so the handlers can put them in lblErro.
    ''' </summary>
    Dim strItemTitulo As String
    Dim strItemValor As String
    Dim strValor As String
    Dim strTitulo As String
    Dim strExiste As String
    Dim strErroSalvar As String
    Dim strItemSeleciona As String

    ''' <summary>
    ''' Per-request flag for whether the first checkDependency option is selected. It becomes the
    ''' final True or False part of a dependency entry.
    ''' </summary>
    Dim CheckedDependency As Boolean = False
    ''' <summary>
    ''' Dependency entries joined by "&amp;", each "value;title|target;second|check". For example,
    ''' item value 1, title Yes, dropdown value V and the first option selected give
    ''' "1;Yes|V;V|True". Entries added on this page store the dropdown value in both target halves,
    ''' while CarregaItems stores DependencyValue and DependencyText from the file.
    ''' </summary>
    Private Property Dependency As String
    ''' <summary>
    ''' Target part "target;second|check" of the entry found for the item being edited.
    ''' btnOKItem_Click uses it to swap in the new target.
    ''' </summary>
    Private Property OldDependency As String
    Private Property NewDependent As String
    ''' <summary>
    ''' Key "value;title" of the entry found for the item being edited. It stays empty when that
    ''' item had no entry.
    ''' </summary>
    Private Property OldDependent As String
    ''' <summary>
    ''' The edited item as "value;text", where text is the full list text such as "Yes (1)".
    ''' btnOKItem_Click finds the row to update by this text.
    ''' </summary>
    Private Property OldListItem As String

    ''' <summary>
    ''' Serializable wrapper that carries the base page view state together with the dependency
    ''' fields, since these private properties would otherwise be lost between postbacks.
    ''' </summary>
    <Serializable()> _
    Public Class FormsItemsViewState
        Public Property BaseState As Object
        Public Property Dependency As String
        Public Property OldDependency As String
        Public Property NewDependent As String
        Public Property OldDependent As String
        Public Property OldListItem As String
    End Class

    ''' <summary>
    ''' Wraps the base state so LoadViewState can restore the dependency fields on the next
    ''' postback.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim vState As New FormsItemsViewState
        vState.BaseState = MyBase.SaveViewState()
        vState.Dependency = Me.Dependency
        vState.OldDependency = Me.OldDependency
        vState.OldDependent = Me.OldDependent
        vState.OldListItem = Me.OldListItem
        Return vState
    End Function

    ''' <summary>
    ''' Restores the dependency fields when the saved object is the wrapper. Any other saved state,
    ''' including none, resets them to empty and goes to the base class unchanged.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        If savedState IsNot Nothing AndAlso TypeOf savedState Is FormsItemsViewState Then
            Dim vState As FormsItemsViewState = CType(savedState, FormsItemsViewState)
            Me.Dependency = vState.Dependency
            Me.OldDependency = vState.OldDependency
            Me.OldDependent = vState.OldDependent
            Me.OldListItem = vState.OldListItem

            ' The inner base state is passed on rather than the wrapper, because the base class
            ' reads only its own saved format.
            MyBase.LoadViewState(vState.BaseState)
        Else
            Me.Dependency = String.Empty
            Me.OldDependency = String.Empty
            Me.OldDependent = String.Empty
            Me.OldListItem = String.Empty
            MyBase.LoadViewState(savedState)
        End If
    End Sub

    Public Property FormID() As Integer
        Get
            Return intFormID
        End Get
        Set(ByVal Value As Integer)
            intFormID = Value
        End Set
    End Property

    Public Property AreaID() As Integer
        Get
            Return intAreaID
        End Get
        Set(ByVal Value As Integer)
            intAreaID = Value
        End Set
    End Property
    Public Property PortalID() As Integer
        Get
            Return intPortalID
        End Get
        Set(ByVal Value As Integer)
            intPortalID = Value
        End Set
    End Property

    ''' <summary>
    ''' Name of the XML element whose items are edited. Its prefix radio, combo or check, in any
    ''' case, turns on the dependency controls throughout the page.
    ''' </summary>
    Public Property Controle() As String
        Get
            Return strControle
        End Get
        Set(ByVal value As String)
            strControle = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request before the click handlers, so the IDs and glossary texts they use are
    ''' already set.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both query string values are decrypted with the Encryption helpers. FormID then selects
        ' the form record that supplies PortalID and AreaID.
        Me.FormID = Encryption.DecNumber(Request.QueryString("FormID"))
        Me.Controle = Encryption.DecQueryStr(Request.QueryString("Controle"))

        Dim dlForm As New DLFormulario
        Dim oCampos As New confFormulario
        oCampos = dlForm.GetInfo_FormID(Me.FormID, DataTools.CurrentUserId())
        Me.PortalID = oCampos.PortalID
        Me.AreaID = oCampos.AreaID

        ' Runs before CarregaItems so the dropdown placeholder is at index 0 before any targets
        ' are appended.
        TrataRegionalization()

        ' Items are read from the file only on the first request. After that the list box and
        ' Dependency come back through view state, so reading again would add every item a second
        ' time and drop unsaved changes.
        If Not Page.IsPostBack Then

            CarregaItems()

        End If
        ' An expiry in the past, private cacheability and no-store keep the browser from showing a
        ' stale copy of the list after edits.
        Response.Cache.SetExpires(System.DateTime.Now.AddMinutes(-1))
        Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
    End Sub
    ''' <summary>
    ''' Sets every caption and message text from the glossary on each request, so the handlers
    ''' always have these texts.
    ''' </summary>
    Private Sub TrataRegionalization()

        Page.Title = MngGlossary.GetText("T25")
        btnAddItem.Text = MngGlossary.GetText("B8")
        btnCancela.Text = MngGlossary.GetText("B2")
        btnCancelItem.Text = MngGlossary.GetText("B2")
        btnOK.Text = MngGlossary.GetText("B1")
        btnOKItem.Text = MngGlossary.GetText("B1")
        lblTituloItem.Text = MngGlossary.GetText("T54")
        lblValorItem.Text = MngGlossary.GetText("T52")
        lblDependency.Text = MngGlossary.GetText("T147")
        ' The placeholder is inserted only while the dropdown is empty, so postbacks that restore
        ' the list don't add it again. Index 0 therefore stands for no dependency target.
        If ddlDependency.Items IsNot Nothing AndAlso ddlDependency.Items.Count = 0 Then
            ddlDependency.Items.Insert(0, MngGlossary.GetText("T149"))
            ddlDependency.DataBind()
        End If
        checkCreateDependency.Text = MngGlossary.GetText("T150")
        ' The two checkDependency choices exist only for dependency-capable controls. Index 0
        ' selected is stored as True and index 1 as False.
        If (Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase)) Then
            If checkDependency.Items IsNot Nothing AndAlso checkDependency.Items.Count = 0 Then
                checkDependency.Items.Add(MngGlossary.GetText("T153"))
                checkDependency.Items.Add(MngGlossary.GetText("T154"))
            End If
        End If


        strItemTitulo = MngGlossary.GetText("E9")
        strItemValor = MngGlossary.GetText("E10")
        strItemSeleciona = MngGlossary.GetText("E11")
        strValor = MngGlossary.GetText("E12")
        strTitulo = MngGlossary.GetText("T54")
        strExiste = MngGlossary.GetText("E13")
        strErroSalvar = MngGlossary.GetText("E14")

        ' The client confirm returns false when the user cancels, which stops the delete postback.
        btnExcluiItemSelect.Attributes.Add("OnClick", "return confirm('" & MngGlossary.GetText("Q1") & "');")
        btnExcluiItemSelect.ToolTip = MngGlossary.GetText("B9")
        btnEditaItem.ToolTip = MngGlossary.GetText("B10")
    End Sub

    ''' <summary>
    ''' Adds one item to the list box only; nothing reaches the file until btnOK_Click.
    ''' </summary>
    Private Sub btnAddItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddItem.Click
        ' The title may be empty only for check and radio controls, or when Controle is empty; the
        ' value is required in every case.
        If String.IsNullOrEmpty(txtTituloItem.Text) AndAlso Not String.IsNullOrEmpty(Controle) AndAlso (Not Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) AndAlso Not Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase)) Then
            lblErro.Text = strItemTitulo
            lblErro.Visible = True
            Exit Sub
        End If

        If txtValorItem.Text = "" Then
            lblErro.Text = strItemValor
            lblErro.Visible = True
            Exit Sub
        End If

        ' Values must be unique within the list, since the move buttons locate items by value.
        If lstBoxSelect.Items.FindByValue(txtValorItem.Text) Is Nothing Then

            Dim oItem As ListItem
            ' List text is always "Title (Value)", so title "Yes" with value "1" shows "Yes (1)".
            ' The title is later recovered as the text before " (Value)", so every place that
            ' builds an item must keep this format.
            oItem = New ListItem(txtTituloItem.Text & " (" & txtValorItem.Text & ")", txtValorItem.Text)

            ' For dependency-capable controls, a ticked create-dependency box needs a real target
            ' (index above 0) before the item is added.
            If Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) Then
                If checkCreateDependency.Checked Then
                    Me.CheckedDependency = checkDependency.Items(0).Selected
                    If ddlDependency.SelectedIndex > 0 Then
                        ' ListItem equality compares text and value, so this blocks an item
                        ' identical to the chosen target. In that case an alert is shown and the
                        ' add is abandoned.
                        If oItem.Equals(ddlDependency.SelectedItem) Then
                            ClientScript.RegisterStartupScript(Page.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("T152")), True)
                            Exit Sub
                        Else
                            If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                                ' Entries are joined with "&", so a separator is added only when
                                ' the string already holds an entry.
                                Me.Dependency &= "&"
                            End If
                            Me.Dependency &= String.Format("{0};{1}|{2};{3}|{4}", txtValorItem.Text, txtTituloItem.Text, ddlDependency.SelectedValue.ToString(), ddlDependency.SelectedValue.ToString(), Me.CheckedDependency.ToString())
                            checkCreateDependency.Checked = False
                            Me.CheckedDependency = False
                        End If
                    Else
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("T149")), True)
                        Exit Sub
                    End If
                End If
                ' The dependency controls are reset after every add, so the next item starts
                ' without a target.
                phCreateDependency.Visible = True
                checkCreateDependency.Checked = False
                phDependencies.Visible = False
                checkDependency.Items(0).Selected = True
                ddlDependency.SelectedIndex = 0
            End If
            lstBoxSelect.Items.Add(oItem)
            txtTituloItem.Text = ""
            txtValorItem.Text = ""
        Else
            lblErro.Text = strTitulo & " " & txtTituloItem.Text & " " & strValor & " " & txtValorItem.Text & " " & strExiste
            lblErro.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' The title of an option, its text before " (Value)": "Sim (com taxa) (S)" with value "S" gives
    ''' "Sim (com taxa)".
    ''' </summary>
    Private Shared Function ItemTitle(ByVal item As ListItem) As String
        ' Cuts off the last value-length-plus-3 characters, which are " (", the value and ")". For
        ' example, "Yes (1)" has length 7 and its value has length 1, so Remove(3) leaves "Yes".
        ' The text must end with that suffix, or the cut lands in the wrong place.
        Return item.Text.Remove(item.Text.Length - item.Value.Length - 3)
    End Function

    ''' <summary>
    ''' Leaves edit mode without touching the list or Dependency, and restores the add button and
    ''' the default dependency controls. The create-dependency panel stays hidden when the dropdown
    ''' holds only the placeholder.
    ''' </summary>
    Private Sub btnCancelItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelItem.Click
        txtTituloItem.Text = ""
        txtValorItem.Text = ""
        checkDependency.Items(0).Selected = True
        phDependencies.Visible = False
        checkCreateDependency.Checked = False
        ddlDependency.SelectedIndex = 0
        btnAddItem.Visible = True
        btnOKItem.Visible = False
        btnCancelItem.Visible = False
        If ddlDependency.Items.Count = 1 Then
            phCreateDependency.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Starts an edit by copying the selected item into the text boxes and recording it in
    ''' OldListItem. If the item has a dependency entry, the entry's target and check choice are
    ''' restored; btnOKItem_Click finishes the edit.
    ''' </summary>
    Private Sub btnEditaItem_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnEditaItem.Click
        If Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) Then
            phCreateDependency.Visible = True
            checkCreateDependency.Checked = False
            phDependencies.Visible = False
            checkDependency.Items(0).Selected = True
            ddlDependency.SelectedIndex = 0
        End If

        ' State from an earlier, unfinished edit is cleared first so it can't carry over into this
        ' one.
        Me.OldDependency = String.Empty
        Me.OldDependent = String.Empty
        Me.OldListItem = String.Empty
        txtTituloItem.Text = ""
        txtValorItem.Text = ""

        btnOKItem.Visible = False
        btnCancelItem.Visible = False
        btnAddItem.Visible = True

        If lstBoxSelect.SelectedIndex >= 0 Then
            txtTituloItem.Text = ""
            txtValorItem.Text = ""
            txtTituloItem.Text = ItemTitle(lstBoxSelect.SelectedItem).Trim
            txtValorItem.Text = lstBoxSelect.SelectedItem.Value
            Me.OldListItem = String.Empty
            ' Stored as "value;text" with the full list text, for example "1;Yes (1)".
            Me.OldListItem = String.Format("{0};{1}", lstBoxSelect.SelectedItem.Value, lstBoxSelect.SelectedItem.Text)
            If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                phCreateDependency.Visible = True
                ' Entries are scanned in order, and the first one whose key matches ends the loop.
                Dim ListDependencies() As String = Me.Dependency.Split("&"c)
                For i As Integer = 0 To ListDependencies.Length - 1 Step 1
                    Dim OldDependent As String = ListDependencies(i).Split("|"c)(0)
                    If Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) Then
                        ' Entries are matched on "value;title", the value from OldListItem and the
                        ' title shown above. btnOK uses the same key to attach the dependency
                        ' attributes.
                        If OldDependent.Equals(String.Format("{0};{1}", Me.OldListItem.Split(";"c)(0), txtTituloItem.Text)) Then
                            Me.OldDependent = ListDependencies(i).Split("|"c)(0)
                            Me.OldDependency = String.Format("{0}|{1}", ListDependencies(i).Split("|"c)(1), ListDependencies(i).Split("|"c)(2))
                            ddlDependency.ClearSelection()
                            ' The stored target must still be in the dropdown. If it is, it is
                            ' selected and the create-dependency box is ticked.
                            If Not ddlDependency.Items.FindByValue(Me.OldDependency.Split(";"c)(0)) Is Nothing Then
                                ddlDependency.Items.FindByValue(Me.OldDependency.Split(";"c)(0)).Selected = True

                                checkCreateDependency.Checked = True
                                phDependencies.Visible = True
                                ' Restores the choice saved as True (first option) or False
                                ' (second option).
                                If ListDependencies(i).Split("|"c)(2) = "True" Then
                                    checkDependency.Items(1).Selected = False
                                    checkDependency.Items(0).Selected = True
                                Else
                                    checkDependency.Items(0).Selected = False
                                    checkDependency.Items(1).Selected = True
                                End If
                                Exit For
                            Else
                                ' The target no longer exists, so the entry is cut from
                                ' Dependency. The three replaces handle, in order, an entry
                                ' preceded by "&", one followed by "&", and one standing alone, so
                                ' no stray separator is left.
                                Me.Dependency = Me.Dependency.Replace(String.Format("&{0}", ListDependencies(i)), String.Empty)
                                Me.Dependency = Me.Dependency.Replace(String.Format("{0}&", ListDependencies(i)), String.Empty)
                                Me.Dependency = Me.Dependency.Replace(ListDependencies(i), String.Empty)
                                Me.OldDependency = String.Empty
                                Me.OldDependent = String.Empty
                                checkCreateDependency.Checked = False
                                phDependencies.Visible = False
                            End If
                        Else
                            ' An entry for a different item resets the controls, so they show no
                            ' dependency unless a later entry matches.
                            checkCreateDependency.Checked = False
                            checkDependency.Items(0).Selected = True
                            ddlDependency.ClearSelection()
                            ddlDependency.SelectedIndex = 0
                        End If
                    End If
                Next
            End If

            ' Switches to edit mode: the OK and cancel buttons replace the add button.
            btnOKItem.Visible = True
            btnAddItem.Visible = False
            btnCancelItem.Visible = True
            lstBoxSelect.Enabled = True

        End If
        ' With no selection nothing above ran, so the user is asked to pick an item.
        If lstBoxSelect.SelectedIndex = -1 Then
            lblErro.Text = strItemSeleciona
            lblErro.Visible = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Commits the edit started by btnEditaItem_Click. It first rewrites the old item's Dependency
    ''' entries, then updates the list row in place, so the row keeps its position.
    ''' </summary>
    Private Sub btnOKItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOKItem.Click
        If txtTituloItem.Text = "" Then
            lblErro.Text = strItemTitulo
            lblErro.Visible = True
            Exit Sub
        End If

        If txtValorItem.Text = "" Then
            lblErro.Text = strItemValor
            lblErro.Visible = True
            Exit Sub
        End If

        Dim oItem As ListItem
        ' Built in the same "title (value)" format used when adding, so ItemTitle still works on
        ' it.
        oItem = New ListItem(String.Format("{0} ({1})", txtTituloItem.Text, txtValorItem.Text), txtValorItem.Text)

        If Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) Then
            If checkCreateDependency.Checked Then
                Me.CheckedDependency = checkDependency.Items(0).Selected
                ' The new key and target. For example, value 2, title Sim, target W and the second
                ' option selected give "2;Sim" and "W;W|False".
                Dim newListItem As String = String.Format("{0};{1}", txtValorItem.Text, txtTituloItem.Text)
                Dim newDependency As String = String.Format("{0};{1}|{2}", ddlDependency.SelectedValue.ToString(), ddlDependency.SelectedValue.ToString(), Me.CheckedDependency.ToString())
                If ddlDependency.SelectedIndex > 0 Then
                    If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                        Dim ListDependencies() As String = Me.Dependency.Split("&"c)
                        Me.Dependency = String.Empty
                        ' Rebuilds Dependency from the entries that remain, joining them with "&"
                        ' and skipping blanks.
                        For i As Integer = 0 To ListDependencies.Count - 1 Step 1
                            ' An entry holding the old key gets the new key, and its old target
                            ' part is swapped for the new one. With the example above,
                            ' "1;Yes|V;V|True" becomes "2;Sim|W;W|False".
                            If Not String.IsNullOrWhiteSpace(Me.OldDependent) AndAlso ListDependencies(i).Contains(Me.OldDependent) Then
                                ListDependencies(i) = ListDependencies(i).Replace(Me.OldDependent, newListItem)
                                If Not String.IsNullOrWhiteSpace(Me.OldDependency) AndAlso ListDependencies(i).Contains(Me.OldDependency) Then
                                    ListDependencies(i) = ListDependencies(i).Replace(Me.OldDependency, newDependency)
                                End If
                            ElseIf String.IsNullOrWhiteSpace(Me.OldDependent) AndAlso ListDependencies(i).Contains(Me.OldListItem.Split("("c)(0).Trim) Then
                                ListDependencies(i) = String.Empty
                            End If
                            If Not String.IsNullOrWhiteSpace(ListDependencies(i)) Then
                                If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                                    Me.Dependency &= "&"
                                End If
                                Me.Dependency &= ListDependencies(i)
                            End If
                        Next
                        ' The new entry is appended only if the rebuild did not already produce
                        ' it, as in the swap above, which avoids a duplicate.
                        If Not Me.Dependency.Contains(String.Concat(newListItem, "|", newDependency)) Then
                            Me.Dependency &= String.Format("&{0}|{1}", newListItem, newDependency)
                        End If
                    Else
                        ' With no existing entries, the new entry becomes the whole string.
                        Me.Dependency = String.Format("{0};{1}|{2};{3}|{4}", txtValorItem.Text, txtTituloItem.Text, ddlDependency.SelectedValue.ToString(), ddlDependency.SelectedValue.ToString(), Me.CheckedDependency.ToString())
                    End If
                Else
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "alert", String.Format("alert('{0}')", MngGlossary.GetText("T149")), True)
                    Exit Sub
                End If
            Else
                ' Unticking the box removes the edited item's entry, matched exactly on its key.
                If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                    Dim ListDependencies() As String = Me.Dependency.Split("&"c)
                    Me.Dependency = String.Empty
                    For i As Integer = 0 To ListDependencies.Count - 1 Step 1
                        If Not String.IsNullOrWhiteSpace(Me.OldDependent) AndAlso ListDependencies(i).Split("|"c)(0).Equals(Me.OldDependent) Then
                            ListDependencies(i) = String.Empty
                        End If
                        If Not String.IsNullOrWhiteSpace(ListDependencies(i)) Then
                            If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                                Me.Dependency &= "&"
                            End If
                            Me.Dependency &= ListDependencies(i)
                        End If
                    Next
                End If
            End If
        End If
        ' Each row whose text equals the old full text gets the new text and value. The row object
        ' stays where it is, so the list order is kept.
        For i As Integer = 0 To lstBoxSelect.Items.Count - 1 Step 1
            If lstBoxSelect.Items(i).Text = Me.OldListItem.Split(";"c)(1) Then
                lstBoxSelect.Items(i).Text = oItem.Text
                lstBoxSelect.Items(i).Value = oItem.Value
            End If
        Next

        ' Leaves edit mode and clears the edit state, as btnCancelItem_Click does.
        If Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) Then
            phCreateDependency.Visible = True
            checkCreateDependency.Checked = False
            phDependencies.Visible = False
            checkDependency.Items(0).Selected = True
            ddlDependency.SelectedIndex = 0
        End If
        Me.OldDependency = String.Empty
        Me.OldDependent = String.Empty
        Me.OldListItem = String.Empty
        txtTituloItem.Text = ""
        txtValorItem.Text = ""
        btnOKItem.Visible = False
        btnCancelItem.Visible = False
        btnAddItem.Visible = True


    End Sub
    ''' <summary>
    ''' Moves the selected item one place down; direction 0 means down.
    ''' </summary>
    Private Sub btnSetaAbaixoItem_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSetaAbaixoItem.Click

        If Not lstBoxSelect.SelectedItem Is Nothing Then
            VerificaPosicao(0, lstBoxSelect.SelectedItem.Value)
        End If

    End Sub

    ''' <summary>
    ''' Moves the first item whose value equals Valor one place up when pintDirecao is 1, and down
    ''' otherwise. It swaps text and value with the neighbour instead of moving ListItem objects. At
    ''' the top (moving up) or the bottom (moving down) it returns without change. btnOK_Click
    ''' writes items in the resulting order.
    ''' </summary>
    Private Sub VerificaPosicao(ByVal pintDirecao As Integer, ByVal Valor As String)
        Dim i As Integer = 0
        Dim icountBox As Integer = 0
        Dim x As Integer = 0
        Dim strTextDown As String = ""
        Dim strTextUp As String = ""
        Dim strValueDown As String = ""
        Dim strValueUp As String = ""
        Dim strDummyText As String = ""
        Dim strDummyValue As String = ""


        icountBox = lstBoxSelect.Items.Count
        x = 0
        ' x is 0, so "i - 1 < x" is the top-edge test and "i + 1 >= icountBox" the bottom-edge
        ' test. For 3 items, index 0 can't move up and index 2 can't move down.
        For i = 0 To lstBoxSelect.Items.Count
            If lstBoxSelect.Items(i).Value = Valor Then
                If pintDirecao = 1 Then
                    If i - 1 < x Then
                        Valor = ""
                        Exit Sub
                    End If
                Else

                    If i + 1 >= icountBox Then
                        Valor = ""
                        Exit Sub
                    End If
                End If

                If pintDirecao = 1 Then
                    strDummyValue = lstBoxSelect.Items(i).Value
                    strValueUp = lstBoxSelect.Items(i - 1).Value
                    strTextDown = lstBoxSelect.Items(i).Text
                    strTextUp = lstBoxSelect.Items(i - 1).Text

                    lstBoxSelect.Items(i - 1).Value = strDummyValue
                    lstBoxSelect.Items(i).Value = strValueUp
                    lstBoxSelect.Items(i - 1).Text = strTextDown
                    lstBoxSelect.Items(i).Text = strTextUp
                    ' Selection belongs to the position rather than the swapped text, so clearing
                    ' it at i leaves the moved entry unselected.
                    lstBoxSelect.Items(i).Selected = False

                    Valor = ""
                    Exit Sub
                Else
                    strDummyValue = lstBoxSelect.Items(i).Value
                    strValueDown = lstBoxSelect.Items(i + 1).Value
                    strTextDown = lstBoxSelect.Items(i).Text
                    strTextUp = lstBoxSelect.Items(i + 1).Text

                    lstBoxSelect.Items(i + 1).Value = strDummyValue
                    lstBoxSelect.Items(i).Value = strValueDown
                    lstBoxSelect.Items(i + 1).Text = strTextDown
                    lstBoxSelect.Items(i).Text = strTextUp
                    Valor = ""
                    lstBoxSelect.Items(i).Selected = False
                    Exit Sub
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Moves the selected item one place up.
    ''' </summary>
    Private Sub btnSetaAcimaItem_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSetaAcimaItem.Click
        If Not lstBoxSelect.SelectedItem Is Nothing Then
            VerificaPosicao(1, lstBoxSelect.SelectedItem.Value)
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected item from the list box, and any dropdown entry equal to it in text and
    ''' value. Dependency is left as it is, but btnOK_Click writes attributes only for items still
    ''' listed, so the entry is not saved.
    ''' </summary>
    Private Sub btnExcluiItemSelect_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnExcluiItemSelect.Click

        If Not lstBoxSelect.SelectedItem Is Nothing Then

            If lstBoxSelect.SelectedIndex > "-1" Then
                ' A new ListItem with the same text and value works here because the collection
                ' removes by equality, not by reference.
                Dim striItem As New ListItem(lstBoxSelect.SelectedItem.Text, lstBoxSelect.SelectedItem.Value)
                lstBoxSelect.Items.Remove(striItem)
                ddlDependency.Items.Remove(striItem)
            End If
            ' With only the placeholder left there is no target to choose, so the dependency
            ' panels are hidden.
            If ddlDependency.Items.Count < 2 Then
                phCreateDependency.Visible = False
                phDependencies.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the list to the parameter file. For each element named Controle, it empties the Items
    ''' child, writes one Item per list row in list order, and then saves the file.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Same path as CarregaItems, built from the IDs resolved in Page_Load.
        Dim strfile As String = Ferramentas.Diretorios.GetPathName(Me.PortalID, Me.AreaID, Me.FormID, DataTools.CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.Parameter)
        Dim oXML As New XmlDocument
        Dim xmlnodes As XmlNodeList

        Try
            '--Carrega o Arquivo
            oXML.Load(strfile)

            Dim externalElement As XmlElement = oXML.DocumentElement

            If externalElement.HasChildNodes Then
                xmlnodes = externalElement.GetElementsByTagName(Me.Controle)
                For i As Integer = 0 To xmlnodes.Count - 1 Step 1
                    If xmlnodes(i).Name = Me.Controle Then

                        Dim XmlElementControl As XmlElement = CType(xmlnodes(i), XmlElement)
                        Dim characteristicNodes As XmlNodeList
                        ' An Items child is created when missing, so a control with no items yet
                        ' can receive them.
                        If XmlElementControl.GetElementsByTagName("Items").Count < 1 Then
                            Dim xmlItems As XmlElement = oXML.CreateElement("Items")
                            XmlElementControl.AppendChild(xmlItems)
                        End If
                        characteristicNodes = XmlElementControl.GetElementsByTagName("Items")

                        For j As Integer = 0 To characteristicNodes.Count - 1 Step 1
                            If characteristicNodes(j).Name = "Items" Then

                                Dim itemsControl As XmlElement = CType(characteristicNodes(j), XmlElement)
                                ' RemoveAll drops the old children and attributes, so the saved
                                ' items follow the list box exactly.
                                characteristicNodes(j).RemoveAll()

                                If lstBoxSelect.Items.Count > 0 Then
                                    For k As Integer = 0 To lstBoxSelect.Items.Count - 1 Step 1
                                        Dim xmlAttributeValue As XmlAttribute = oXML.CreateAttribute("Value")
                                        xmlAttributeValue.Value = lstBoxSelect.Items(k).Value

                                        Dim xmlItem As XmlElement = oXML.CreateElement("Item")
                                        For Each dependencyEntry As String In Me.Dependency.Split("&"c)
                                            ' Entries are matched on "value;title" built from the
                                            ' row, the same key btnEditaItem_Click and
                                            ' CarregaItems use. For example, the entry
                                            ' "1;Yes|V;V|True" on row "Yes (1)" gives
                                            ' DependencyValue V, DependencyText V and
                                            ' DependencyCheck True.
                                            If dependencyEntry.Split("|"c)(0) = String.Format("{0};{1}", lstBoxSelect.Items(k).Value, ItemTitle(lstBoxSelect.Items(k))).Trim Then
                                                Dim xmlAttributeDependencyValue As XmlAttribute = oXML.CreateAttribute("DependencyValue")
                                                xmlAttributeDependencyValue.Value = dependencyEntry.Split("|"c)(1).Split(";"c)(0)

                                                Dim xmlAttributeDependencyText As XmlAttribute = oXML.CreateAttribute("DependencyText")
                                                xmlAttributeDependencyText.Value = dependencyEntry.Split("|"c)(1).Split(";"c)(1)

                                                Dim xmlAttributeDependencyCheck As XmlAttribute = oXML.CreateAttribute("DependencyCheck")
                                                xmlAttributeDependencyCheck.Value = dependencyEntry.Split("|"c)(2)

                                                xmlItem.Attributes.Append(xmlAttributeDependencyValue)
                                                xmlItem.Attributes.Append(xmlAttributeDependencyText)
                                                xmlItem.Attributes.Append(xmlAttributeDependencyCheck)
                                            End If
                                        Next
                                        ' Value is appended after any dependency attributes. The
                                        ' element text holds the title without its " (value)"
                                        ' suffix.
                                        xmlItem.Attributes.Append(xmlAttributeValue)
                                        xmlItem.InnerText = ItemTitle(lstBoxSelect.Items(k)).Trim
                                        itemsControl.AppendChild(xmlItem)
                                    Next

                                Else

                                    ' An empty list removes the Items element altogether.
                                    XmlElementControl.RemoveChild(itemsControl)
                                End If
                            End If
                        Next
                    End If
                Next

            End If
            '--Salva o arquivo
            oXML.Save(strfile)

        Catch ex As Exception
            ' A failure is logged rather than shown, and the save stops at the point of failure.
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.UI.FormsItems.btnOK_Click", ex.ToString, EventCodes.SelbeRa_Page_General_Error, Nothing)
        Finally
            oXML = Nothing
            xmlnodes = Nothing
            ' The client CancelEdit() call is registered on every outcome, whether the save
            ' succeeded or failed.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
        End Try


    End Sub

    ''' <summary>
    ''' Leaves without saving. Only btnOK_Click writes the file, so list changes made on this page
    ''' are not stored.
    ''' </summary>
    Private Sub btnCancela_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancela.Click
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "ClosePage", "CancelEdit();", True)
    End Sub

    ''' <summary>
    ''' Shows the target dropdown and the check choices only while create-dependency is ticked.
    ''' </summary>
    Private Sub checkCreateDependency_CheckedChanged(sender As Object, e As EventArgs) Handles checkCreateDependency.CheckedChanged
        If checkCreateDependency.Checked Then
            phDependencies.Visible = True
        Else
            phDependencies.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Fills the list box and Dependency from the parameter file, and fills the dropdown with
    ''' candidate targets. Page_Load calls it only on the first request.
    ''' </summary>
    Private Sub CarregaItems()
        Dim file As String = Ferramentas.Diretorios.GetPathName(Me.PortalID, Me.AreaID, Me.FormID, DataTools.CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.Parameter)
        Dim oXML As New XmlDocument
        Dim xmlnodes As XmlNodeList

        ' Dependency is rebuilt from the file, so it starts empty.
        Me.Dependency = String.Empty
        Try
            '--Carrega o Arquivo
            oXML.Load(file)

            Dim externalElement As XmlElement = oXML.DocumentElement

            If externalElement.HasChildNodes Then
                xmlnodes = externalElement.GetElementsByTagName(Me.Controle)
                For i As Integer = 0 To xmlnodes.Count - 1 Step 1
                    If xmlnodes(i).Name = Me.Controle Then
                        Dim XmlElementControl As XmlElement = CType(xmlnodes(i), XmlElement)
                        Dim characteristicNodes As XmlNodeList = CType(xmlnodes(i), XmlElement).GetElementsByTagName("Items")
                        Dim itemNode As XmlNode

                        If characteristicNodes(i) IsNot Nothing Then
                            If characteristicNodes(i).Name = "Items" Then
                                For Each itemNode In characteristicNodes(i).ChildNodes
                                    Dim oItem As ListItem
                                    ' Items are shown as "title (value)", so ItemTitle can later
                                    ' cut the title back out.
                                    oItem = New ListItem(String.Format("{0} ({1})", itemNode.InnerText, itemNode.Attributes("Value").Value), itemNode.Attributes("Value").Value)
                                    lstBoxSelect.Items.Add(oItem)
                                    ' Only items whose DependencyValue matches DIV, digits, p,
                                    ' digits (case-sensitive) become entries. Each is stored as
                                    ' "value;title|DependencyValue;DependencyText|DependencyCheck".
                                    If itemNode.Attributes("DependencyValue") IsNot Nothing AndAlso Regex.IsMatch(itemNode.Attributes("DependencyValue").Value, "DIV[0-9]+p[0-9]+") Then
                                        If Not String.IsNullOrWhiteSpace(Me.Dependency) Then
                                            Me.Dependency &= "&"
                                        End If
                                        Me.Dependency &= String.Format("{0};{1}|{2};{3}|{4}", itemNode.Attributes("Value").Value, itemNode.InnerText, itemNode.Attributes("DependencyValue").Value, itemNode.Attributes("DependencyText").Value, itemNode.Attributes("DependencyCheck").Value)
                                    End If
                                Next
                            End If
                        End If

                        If Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) Then
                            ' Candidate targets are the children of the root's first child whose
                            ' names start with "div" in any case.
                            Dim listControls As XmlNodeList = externalElement.FirstChild.ChildNodes
                            For controls As Integer = 0 To listControls.Count - 1
                                If listControls(controls).Name.StartsWith("div", StringComparison.OrdinalIgnoreCase) Then
                                    Dim controlName As String
                                    ' A format string; AddItem fills {0} with the element's
                                    ' Apelido text.
                                    controlName = "Div-{0}"
                                    AddItem(CType(listControls(controls), XmlElement), controlName)
                                End If
                            Next
                        End If
                        characteristicNodes = Nothing
                        itemNode = Nothing
                    End If
                Next
                ' The create-dependency panel appears only when the dropdown holds at least one
                ' target besides the placeholder, and all dependency controls start unset.
                If Controle.StartsWith("check", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("combo", StringComparison.OrdinalIgnoreCase) OrElse Controle.StartsWith("radio", StringComparison.OrdinalIgnoreCase) Then
                    If ddlDependency.Items.Count > 1 Then
                        phCreateDependency.Visible = True
                    End If
                    checkCreateDependency.Checked = False
                    phDependencies.Visible = False
                    ddlDependency.SelectedIndex = 0
                    checkDependency.Items(0).Selected = True
                End If
            End If

        Catch ex As Exception
            ' A load or read failure is logged, leaving the list with whatever was added before
            ' the failure.
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.UI.FormsItems.CarregaItems", ex.ToString, EventCodes.SelbeRa_Page_General_Error, Nothing)

        Finally
            oXML = Nothing
            xmlnodes = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Adds one dropdown entry per non-blank Apelido child of the element, using the formatted text
    ''' and the element's own name as the value. For example, element div1 with Apelido Age gives
    ''' text "Div-Age" and value "div1".
    ''' </summary>
    Private Sub AddItem(ByVal xmlElementControl As XmlElement, ByVal controlName As String)
        Dim listNode As XmlNodeList = xmlElementControl.ChildNodes
        For Each node1 As XmlNode In listNode
            If node1.Name.Equals("Apelido") AndAlso Not String.IsNullOrWhiteSpace(node1.InnerText) Then
                Dim itemListControls As New ListItem(String.Format(controlName, node1.InnerText), xmlElementControl.Name)
                ddlDependency.Items.Add(itemListControls)
            End If
        Next
    End Sub

End Class
End Namespace
