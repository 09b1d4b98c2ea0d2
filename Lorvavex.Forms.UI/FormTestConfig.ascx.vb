' Lets a tester pick a form, one of its versions and a set of runtime options, then either hands
' them to the hosting page to render the form or exports the form's configuration as a download.
' On first load it fills the captions from the glossary and lists the forms of the area named in
' the query string. Choosing a form shows the details panel and fills the version list, and
' choosing a version refills the two section checklists. The version list is the shared state:
' value "0" means the development configuration and any other value is a published instance id,
' which both buttons turn into a version number before acting.
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Engine.Configuration
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore
Imports Lorvavex.Forms.Engine.DEVOPS

Public Class FormTestConfig
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only on the first request, so postbacks keep the user's selections and checkbox states.
        If (Not IsPostBack) Then
            TrataRegionalization()
            LoadForms()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblForm.Text = MngGlossary.GetText("form")
        btnLoadForm.Text = MngGlossary.GetText("loadform")
        lblversion.Text = MngGlossary.GetText("version")
        lblLoadParams.Text = MngGlossary.GetText("params")
        chkTestMode.Text = MngGlossary.GetText("testmode")
        chkTestMode.Checked = True
        chkPartialSave.Text = MngGlossary.GetText("psaveenable")
        chkPartialSave.Checked = True
        chkFormEnabled.Text = MngGlossary.GetText("T24")
        chkFormEnabled.Checked = True
        chkFormGrid.Text = MngGlossary.GetText("usegrid")
        lblItemId.Text = MngGlossary.GetText("loaditem")
        lblParentGUID.Text = MngGlossary.GetText("forceparent")
        lblHideSections.Text = MngGlossary.GetText("hidedivs")
        lblDisableSections.Text = MngGlossary.GetText("disabledivs")
        lblTestConfig.Text = MngGlossary.GetText("testconfigs")
        chkEnableCancel.Text = MngGlossary.GetText("enablecancel")
        btnExport.Text = MngGlossary.GetText("B16")
    End Sub

    Private Sub LoadForms()
        ' AreaId arrives encrypted; without it the list holds only the placeholder.
        If Not String.IsNullOrWhiteSpace(Request("AreaId")) Then
            Dim areaid As Integer = Encryption.DecNumber(Request("AreaId"))
            ' Forms whose Configuration is blank are left out.
            ddlForms.DataSource = FormConfigManager.List(areaid).Where(Function(current) Not String.IsNullOrWhiteSpace(current.Configuration)).[Select](Function(current) current)
            ddlForms.DataTextField = "Titulo"
            ddlForms.DataValueField = "Id"
            ddlForms.DataBind()
        End If
        ' The placeholder is inserted after binding, at index 0 with an empty value, so
        ' SelectedIndex 0 means no form chosen; the other handlers test for this.
        ddlForms.Items.Insert(0, New ListItem("Selecione um formulário", ""))
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddlForms.SelectedIndexChanged
        ' Hidden first, so going back to the placeholder hides the details again.
        phdetails.Visible = False
        If ddlForms.SelectedIndex > 0 Then
            phdetails.Visible = True
            LoadVersions()
        End If
    End Sub

    Private Sub LoadVersions()
        ' The development entry "0" always comes first, then published versions in ascending
        ' order, each valued by instance id rather than version number; versions 3 and 1 give "0",
        ' the id of version 1, then the id of version 3.
        ddlVersions.Items.Clear()
        ddlVersions.Items.Add(New ListItem("Desenvolvimento", "0"))
        Dim forms As IEnumerable(Of Objects.PublishedForm) = Management.PublishedForm.List(CInt(ddlForms.SelectedValue))
        If Not forms Is Nothing AndAlso forms.Any() Then
            For Each form As Objects.PublishedForm In (From frm In forms Order By frm.Version)
                ddlVersions.Items.Add(New ListItem($"Versão {form.Version}", form.InstanceId.ToString()))
            Next
        End If
        ' The list was rebuilt, so selection returns to development and the section lists are
        ' reloaded to match.
        ddlVersions.SelectedIndex = 0
        LoadDetails()
    End Sub

    Private Sub ddlVersions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlVersions.SelectedIndexChanged
        LoadDetails()
    End Sub

    Private Sub LoadDetails()
        Dim config As IFormConfigInfo
        ' Value 0 reads the editable configuration by form id; any other value reads the published
        ' one by instance id.
        If CInt(ddlVersions.SelectedValue) = 0 Then
            config = FormConfigManager.GetInfo(CInt(ddlForms.SelectedValue))
        Else
            config = Management.PublishedForm.GetInfo(CInt(ddlVersions.SelectedValue))
        End If
        Dim divs As IEnumerable(Of Structs.ControlConfig) = ConfigurationManager.GetSelectableDIVS(config)

        ' Cleared before binding, so a configuration with no selectable sections leaves both lists
        ' empty rather than showing the previous form's sections.
        chkHideSections.Items.Clear()
        chkDisableSections.Items.Clear()

        If Not divs Is Nothing AndAlso divs.Any() Then
            chkHideSections.DataSource = divs
            ' Apelido is both text and value, so SelectDIVNames returns section names.
            chkHideSections.DataTextField = "Apelido"
            chkHideSections.DataValueField = "Apelido"
            chkHideSections.DataBind()

            chkDisableSections.DataSource = divs
            chkDisableSections.DataTextField = "Apelido"
            chkDisableSections.DataValueField = "Apelido"
            chkDisableSections.DataBind()
        End If
    End Sub

    Private Sub btnLoadForm_Click(sender As Object, e As EventArgs) Handles btnLoadForm.Click
        If ddlForms.SelectedIndex < 1 Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", "alert('Um formulário deve ser selecionado!');", True)
            Return
        End If
        Dim version As Integer = 0
        ' Turns the selected instance id into its version number; 0 stands for development.
        If CInt(ddlVersions.SelectedValue) <> 0 Then
            version = Management.PublishedForm.GetInfo(CInt(ddlVersions.SelectedValue)).Version
        End If
        ' The grandparent control is cast to FormTest; a blank item id is passed as 0.
        CType(Me.Parent.Parent, FormTest).LoadForm(CInt(ddlForms.SelectedValue), version, chkTestMode.Checked, chkPartialSave.Checked, chkFormGrid.Checked, chkFormEnabled.Checked, If(String.IsNullOrWhiteSpace(txtItemId.Text), 0, CInt(txtItemId.Text)), txtParentGUID.Text, chkEnableCancel.Checked, SelectDIVNames(chkHideSections), SelectDIVNames(chkDisableSections))
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        If ddlForms.SelectedIndex < 1 Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ERROR", "alert('Um formulário deve ser selecionado!');", True)
            Return
        End If
        Dim version As Integer = 0
        If CInt(ddlVersions.SelectedValue) <> 0 Then
            version = Management.PublishedForm.GetInfo(CInt(ddlVersions.SelectedValue)).Version
        End If
        ' The exported file is offered through a DownloadHandler link that the client-side
        ' downloadForm function opens.
        Dim jsonFile As String = DEVOPS.Export.ExportConfiguration(CInt(ddlForms.SelectedValue), version)
        Page.ClientScript.RegisterStartupScript(GetType(String), "EXPORTFORM", $"downloadForm('{Handlers.DownloadHandler.GetLink(jsonFile, System.DateTime.MinValue, "")}');", True)
    End Sub

    Private Function SelectDIVNames(ByVal chkControl As System.Web.UI.WebControls.CheckBoxList) As Collections.Generic.List(Of String)
        ' Returns Nothing, not an empty list, when there are no items or none are checked.
        If chkControl.Items Is Nothing OrElse chkControl.Items.Count = 0 Then Return Nothing
        ' ListItemCollection is not generic, so items are cast through Object to ListItem.
        Dim items As IEnumerable(Of String) = chkControl.Items.Cast(Of Object).Where(Function(i) CType(i, ListItem).Selected).Select(Function(i) CType(i, ListItem).Value)
        If Not items Is Nothing AndAlso items.Any() Then
            Return items.ToList
        Else
            Return Nothing
        End If
    End Function
End Class
