' Edits one popup configuration record for admins. On the first request, Page_Load reads the "id"
' query value through DecNumber into ItemConfigId, localizes the labels, builds the fixed lists
' and fills every control from the stored ItemPageConfig. ItemConfigId lives in ViewState, so the
' later OK postback reloads and updates that same record. On OK, btnok_Click copies the controls
' back, joins the chosen sections into a semicolon-terminated string and saves. It then either
' runs CloseAndRebind in the browser or shows a localized alert.
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Library.Encryption
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Configuration.AreaDeTrabalho
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Partial Public Class PopupPreset
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Reads 0 when nothing was stored, for example when the page was opened without an "id" query
    ''' value.
    ''' </summary>
    Private Property ItemConfigId As Integer
        Get
            Return If(Me.ViewState("ItemConfigId") Is Nothing, 0, CInt(Me.ViewState("ItemConfigId")))
        End Get
        Set(value As Integer)
            Me.ViewState.Add("ItemConfigId", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The admin access check runs on every request, postbacks included, before any control is
        ' touched.
        Global.DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/PopupPresets.aspx")
        If Not IsPostBack Then
            ' This runs only on the first request, and postbacks get the id back from ViewState.
            If Not String.IsNullOrEmpty(Request("id")) Then ItemConfigId = DecNumber(Request("id"))
            TrataRegionalization()
            RestoreValues()
        End If
        ' Called on every request, outside the IsPostBack block, so the client handler is emitted
        ' on each page render.
        LoadScripts()
        Page.Title = String.Format(DrataVia.Globalization.Glossary.GetText("edition"), MngGlossary.GetText("popupcfg").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblTelaItem.Text = MngGlossary.GetText("popupcfg")
        btnok.Text = MngGlossary.GetText("msgok")
        btncancel.Value = MngGlossary.GetText("cancel")
        chkShowTabs.Text = MngGlossary.GetText("usetabs")
        lblShowSections.Text = MngGlossary.GetText("show")
        lblNome.Text = MngGlossary.GetText("name")
        obrnome.Text = DrataVia.Globalization.Glossary.GetText("required")
        chkIsDefault.Text = MngGlossary.GetText("setdefault")
        chkShowData.Text = MngGlossary.GetText("showdataatt")
        chkIsolateAttachments.Text = MngGlossary.GetText("isolateatt")
        chkAttHistory.Text = MngGlossary.GetText("atthistory")
        lblattorder.Text = MngGlossary.GetText("attorder")
        chkAttGroupTypes.Text = MngGlossary.GetText("groupatttype")
        chkStepSLA.Text = MngGlossary.GetText("showstepsla")
        lblattachments.Text = MngGlossary.GetText("attachments")
    End Sub

    Private Sub RestoreValues()
        ' BindCampos must run first, because the stored field, direction and section codes below
        ' are matched against the items it adds.
        BindCampos()
        Dim itemconfiguration As ItemPageConfig = Configuration.AreaDeTrabalho.PopUpConfig.GetInfo(ItemConfigId)

        chkShowTabs.Checked = itemconfiguration.UtilizarTabs
        chkIsDefault.Checked = itemconfiguration.IsDefault
        chkShowData.Checked = itemconfiguration.ShowDataAttachments
        chkIsolateAttachments.Checked = itemconfiguration.IsolateAttachments
        chkAttGroupTypes.Checked = itemconfiguration.AttachmentGroupByType
        chkStepSLA.Checked = itemconfiguration.ShowStepSLA
        chkAttHistory.Checked = itemconfiguration.AttachmentHistory

        ' An alias of "--" counts as no name, so the textbox stays empty.
        If Not String.IsNullOrWhiteSpace(itemconfiguration.ConfigAlias) AndAlso itemconfiguration.ConfigAlias <> "--" Then
            txtNome.Text = itemconfiguration.ConfigAlias
        End If

        If Not String.IsNullOrWhiteSpace(itemconfiguration.SecoesItem) Then
            ' btnok_Click saves each code with a trailing ";", as in "DETAILS;HISTORY;". The empty
            ' last entry matches no item and is skipped, and the chosen list follows the saved
            ' order.
            Dim secoes As String() = itemconfiguration.SecoesItem.Split(";"c)
            For i As Integer = 0 To secoes.Length - 1 Step 1
                Dim secao As String = secoes(i)
                Dim itm As RadListBoxItem = (From s As RadListBoxItem In lstSecoesOut.Items Where s.Value = secao Select s).FirstOrDefault
                If Not itm Is Nothing Then lstSecoesIn.Items.Add(itm)
            Next
        End If

        ' If the stored field is not among the list values, the default first item "DESCR" stays
        ' selected.
        If Not lstattorderfield.Items.FindByValue(itemconfiguration.AttachmentOrderField) Is Nothing Then
            lstattorderfield.ClearSelection()
            lstattorderfield.Items.FindByValue(itemconfiguration.AttachmentOrderField).Selected = True
        End If

        ' The direction defaults to the first item, "ASC", and switches to "DESC" only when the
        ' stored flag is false.
        lstattorderdir.SelectedIndex = 0
        If Not itemconfiguration.AttachmentOrderAscending AndAlso Not lstattorderdir.Items.FindByValue("DESC") Is Nothing Then
            lstattorderdir.ClearSelection()
            lstattorderdir.Items.FindByValue("DESC").Selected = True
        End If
    End Sub

    Private Sub BindCampos()
        ' The empty-list guard means the lists are built once, so repeat calls add no duplicate
        ' items. The section lists are cleared before being refilled with the six fixed codes.
        If lstattorderfield.Items.Count <= 0 Then
            lstattorderfield.Items.Add(New ListItem(MngGlossary.GetText("descr"), "DESCR"))
            lstattorderfield.Items.Add(New ListItem(MngGlossary.GetText("createdate"), "DATE"))
            lstattorderfield.SelectedIndex = 0

            lstattorderdir.Items.Add(New ListItem(MngGlossary.GetText("sortasc"), "ASC"))
            lstattorderdir.Items.Add(New ListItem(MngGlossary.GetText("sortdesc"), "DESC"))
            lstattorderdir.SelectedIndex = 0

            lstSecoesOut.Items.Clear()
            lstSecoesIn.Items.Clear()

            lstSecoesOut.Items.Add(New RadListBoxItem(MngGlossary.GetText("execfield"), "HOME"))
            lstSecoesOut.Items.Add(New RadListBoxItem(MngGlossary.GetText("details"), "DETAILS"))
            lstSecoesOut.Items.Add(New RadListBoxItem(MngGlossary.GetText("history"), "HISTORY"))
            lstSecoesOut.Items.Add(New RadListBoxItem(MngGlossary.GetText("attachments"), "ATTACHMENTS"))
            lstSecoesOut.Items.Add(New RadListBoxItem(MngGlossary.GetText("messages"), "MSGS"))
            lstSecoesOut.Items.Add(New RadListBoxItem(MngGlossary.GetText("gps"), "GPS"))
        End If
    End Sub

    Private Sub LoadScripts()
        Dim js As New System.Text.StringBuilder
        js.AppendLine()
        ' This handler cancels any attempt to transfer the HOME item and shows the localized
        ' "errnohome" text instead.
        js.AppendLine("        function onClientTransferring(sender, eventArgs) {")
        js.AppendLine("            if (eventArgs.get_item().get_value() == 'HOME') {")
        js.AppendFormat("                alert('{0}');", MngGlossary.GetText("errnohome"))
        js.AppendLine()
        js.AppendLine("                eventArgs.set_cancel(true);")
        js.AppendLine("            }")
        js.AppendLine("        }")
        ' The block is keyed by String type and "DROPPING", so a second registration with the same
        ' key within a request is ignored.
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "DROPPING", js.ToString, True)
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' Nothing is saved unless every validator on the page passes, including the required name.
        If Not Page.IsValid Then Return
        Try
            ' The record is fetched again rather than built new, so any fields this form does not
            ' edit keep their stored values.
            Dim itemconfiguration As ItemPageConfig = Configuration.AreaDeTrabalho.PopUpConfig.GetInfo(ItemConfigId)
            itemconfiguration.ConfigAlias = txtNome.Text
            itemconfiguration.UtilizarTabs = chkShowTabs.Checked
            itemconfiguration.IsDefault = chkIsDefault.Checked
            itemconfiguration.ShowDataAttachments = chkShowData.Checked
            itemconfiguration.IsolateAttachments = chkIsolateAttachments.Checked
            itemconfiguration.AttachmentHistory = chkAttHistory.Checked
            itemconfiguration.AttachmentOrderField = lstattorderfield.SelectedValue
            ' This is true only when "ASC" is selected, and any other value stores a descending
            ' order.
            itemconfiguration.AttachmentOrderAscending = lstattorderdir.SelectedValue = "ASC"
            itemconfiguration.AttachmentGroupByType = chkAttGroupTypes.Checked
            itemconfiguration.ShowStepSLA = chkStepSLA.Checked
            Dim sections As New System.Text.StringBuilder
            ' For example, DETAILS then HISTORY in the chosen list gives "DETAILS;HISTORY;", and
            ' an empty list gives "".
            For Each itm As RadListBoxItem In lstSecoesIn.Items
                sections.AppendFormat("{0};", itm.Value)
            Next
            itemconfiguration.SecoesItem = sections.ToString
            Configuration.AreaDeTrabalho.PopUpConfig.SaveInfo(itemconfiguration)
            ' Runs the client function CloseAndRebind once the response loads, and only after
            ' SaveInfo returned without throwing.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
        Catch ex As ExistingAlias
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", String.Format("alert('{0}');", MngGlossary.GetText("errdupalias")), True)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", String.Format("alert('{0}');", String.Format(DrataVia.Globalization.Glossary.GetText("errupdatef"), MngGlossary.GetText("popupcfg").ToLower)), True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for blank or non-numeric text. Numeric text goes through CInt, which rounds halves
    ''' to even, so "2.5" gives 2.
    ''' </summary>
    Private Function GetIntValue(ByVal textField As TextBox) As Integer
        Return If(String.IsNullOrWhiteSpace(textField.Text), 0, If(Not IsNumeric(textField.Text), 0, CInt(textField.Text)))
    End Function
End Class
