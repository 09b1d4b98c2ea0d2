' Admin page for creating or editing a portal. On first load it checks admin access, decrypts the
' "id" query value into PortalID, sets localized texts and fills the page-template list. Assigning
' PortalID loads the portal and its root area into the controls through RestoreValues. On OK, a
' PortalID of 0 builds and creates a new portal; otherwise the root area is updated first, then
' the portal. Either branch ends by registering a client script that closes the dialog or shows an
' alert.
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports System.Collections.Generic
Imports System.Linq


Partial Public Class SubPortalEdit
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Kept in ViewState so it survives postbacks; 0 means a new portal. The setter also calls
    ''' RestoreValues, so every assignment refills the controls from storage.
    ''' </summary>
    Private Property PortalID As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("PortalID"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("PortalID", value)
            RestoreValues()
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/SubPortals.aspx")
        If Not IsPostBack Then
            ' Set before PortalID is assigned; RestoreValues replaces it with PortalID when the
            ' portal is found.
            grpadmin.Owner = -1
            If Not String.IsNullOrEmpty(Request("id")) Then
                ' Runs before TrataRegionalization and LoadPageTemplates, but RestoreValues calls
                ' LoadPageTemplates itself, so the template list exists before a value is selected
                ' in it.
                PortalID = Encryption.DecNumber(Request("id"))
            End If
            TrataRegionalization()
            LoadPageTemplates()
            If PortalID = 0 Then
                ' For a new portal an extra entry with value 0 goes at index 0; btnok_Click passes
                ' "SelectedIndex = 0" to Create, so choosing this first entry is what that flag
                ' reports.
                grpadmin.Items.Insert(0, New System.Web.UI.WebControls.ListItem(MngGlossary.GetText("createlocal"), 0))
                txtfolder.Enabled = True
            Else
                txtfolder.Enabled = False
            End If
        End If
        Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("portals").ToLower)
    End Sub

    Private Sub LoadPageTemplates()
        ' The empty-list guard makes repeat calls harmless: whichever of Page_Load or
        ' RestoreValues runs first fills the list and the other skips it.
        If lstpagetemplates IsNot Nothing AndAlso lstpagetemplates.Items.Count() <= 0 Then
            Dim Templates As IEnumerable(Of String) = Management.Settings.ListPageTemplates()
            For Each Template As String In Templates
                lstpagetemplates.Items.Add(Template)
            Next
            ' The "-Default-" entry has an empty value, which is how a root area with no template
            ' file is shown and saved.
            lstpagetemplates.Items.Insert(0, New System.Web.UI.WebControls.ListItem("-Default-", String.Empty))
        End If
    End Sub

    Private Sub RestoreValues()
        Dim oPortal As ValueObjects.Portal = Management.Portal.GetInfo(PortalID)
        If Not oPortal Is Nothing Then
            txtname.Text = oPortal.Name
            txtfolder.Text = oPortal.Folder
            grpadmin.Owner = PortalID
            If grpadmin.Items.FindByValue(oPortal.AdminId) IsNot Nothing Then
                grpadmin.ClearSelection()
                grpadmin.Items.FindByValue(oPortal.AdminId).Selected = True
            End If
            listaacesso.SelectedValues = oPortal.Readers
            LoadPageTemplates()
            Dim RootArea As ValueObjects.Area = Management.Area.GetInfo(oPortal.RootAreaId)
            ' A template file that is no longer in the listed templates is added so the selection
            ' below can point at it; a Nothing file maps to the empty value, which matches the
            ' default entry instead.
            If lstpagetemplates.Items.FindByValue(If(RootArea.TemplateFile, String.Empty)) Is Nothing Then lstpagetemplates.Items.Add(RootArea.TemplateFile)
            lstpagetemplates.SelectedValue = If(RootArea.TemplateFile, String.Empty)
            ' System portals keep name, folder and administrator read-only, while readers and
            ' template stay editable.
            If oPortal.SystemPortal Then
                DesabilitaTela()
            End If
        End If
    End Sub

    Private Sub DesabilitaTela()
        txtname.Enabled = False
        txtfolder.Enabled = False
        grpadmin.Enabled = False
    End Sub

    Private Sub TrataRegionalization()
        'Labels
        lblname.Text = Glossary.GetText("name")
        lblfolder.Text = Glossary.GetText("folder")
        lbladmin.Text = Glossary.GetText("administrator")
        lblreaders.Text = Glossary.GetText("groupsaccess")
        'Botoes
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        'Validadores
        reqname.ErrorMessage = Glossary.GetText("required")
        reqfolder.ErrorMessage = Glossary.GetText("required")
        lbltemplate.Text = Glossary.GetText("template")
        valfolder.ErrorMessage = MngGlossary.GetText("errfolderformat")
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        Dim oPortal As ValueObjects.Portal
        Dim duplicated As Boolean = False
        If PortalID = 0 Then
            oPortal = New ValueObjects.Portal()
            With oPortal
                .AdminId = grpadmin.SelectedValue
                .Folder = txtfolder.Text
                .LocalOnly = False
                .Name = txtname.Text
                ' The alias is derived from the name with ClearString rather than entered by the
                ' user.
                .Alias = Library.Text.ClearString(.Name)
                .Readers = listaacesso.SelectedValues
                .SystemPortal = False
            End With
            ' After a failed Create, duplicated is read to pick between the duplicate-portal
            ' message and the generic insert error.
            If Management.Portal.Create(oPortal, grpadmin.SelectedIndex = 0, lstpagetemplates.SelectedValue, duplicated, 0) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
            Else
                If duplicated Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errdupportal") & "');", True)
                Else
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errinsertm"), Glossary.GetText("portal")) & "');", True)
                End If
            End If
        Else
            ' Only the edited fields are overwritten; Alias, LocalOnly and SystemPortal keep their
            ' stored values.
            oPortal = Management.Portal.GetInfo(PortalID)
            With oPortal
                .AdminId = grpadmin.SelectedValue
                .Folder = txtfolder.Text
                .Name = txtname.Text
                .Readers = listaacesso.SelectedValues
            End With

            ' The root area takes the same readers as the portal. It is saved first; if that fails
            ' the portal is not updated, but if the later portal update fails the area changes
            ' remain.
            Dim RootArea As ValueObjects.Area = Management.Area.GetInfo(oPortal.RootAreaId)
            RootArea.TemplateFile = lstpagetemplates.SelectedValue
            RootArea.Readers = listaacesso.SelectedValues
            Dim changednames As Boolean = False
            If Not Management.Area.Update(RootArea, changednames) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("portal")) & "');", True)
            Else
                ' As with Create, duplicated is checked after a failed Update to choose the alert
                ' text.
                If Management.Portal.Update(oPortal, duplicated) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
                Else
                    If duplicated Then
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errdupportal") & "');", True)
                    Else
                        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), Glossary.GetText("portal")) & "');", True)
                    End If
                End If
            End If

        End If
    End Sub

End Class
