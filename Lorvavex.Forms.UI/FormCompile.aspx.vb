Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs

''' <summary>
''' Pop-up the editor opens to publish the form: lists what the publication will do (CompilerTools.GetActions),
''' lets the user pick the table columns that no field uses any more to be dropped, and publishes
''' (CompilerTools.Publish). After a successful publication the editor is refreshed.
''' </summary>
Partial Public Class FormCompile
    Inherits Page

    Public ReadOnly Property FormControl As EditorModal
        Get
            ' This page must run under the EditorModal master page.
            Return Master
        End Get
    End Property

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/LorvavexForms/Formularios.aspx")
        If Not IsPostBack Then
            Page.Title = MngGlossary.GetText("frmpublish")
            btnPublish.Text = MngGlossary.GetText("frmpublish")
            btnClose.Text = MngGlossary.GetText("close")

            Dim formConfig = FormControl.FormConfigInfo
            Dim actions As CompilerReturn = CompilerTools.GetActions(formConfig)
            ShowMessages(actions)

            ' The columns of the form's table that no field uses any more ask for confirmation before they are dropped.
            If actions.ReturnMessages.Any(Function(m) m.Type = CompilerReturn.CompileMessage.MessageType.Confirm) Then
                Dim aliases = ConfigurationManager.GetFieldsConfiguration(formConfig, True).Select(Function(f) f.Apelido).ToList()
                For Each column As FormFieldInfo In FormItems.ListCampos(formConfig.Apelido)
                    If Not aliases.Any(Function(a) column.FieldName.Equals(a, StringComparison.InvariantCultureIgnoreCase)) Then
                        chkDropColumns.Items.Add(New ListItem(String.Format(MngGlossary.GetText("confirmcoldrop"), column.FieldName), column.FieldName))
                    End If
                Next
            End If
            btnPublish.Visible = actions.IsSuccess
        End If
    End Sub

    Private Sub ShowMessages(result As CompilerReturn)
        rptMessages.DataSource = result.ReturnMessages.Where(Function(m) m.Type <> CompilerReturn.CompileMessage.MessageType.Confirm)
        rptMessages.DataBind()
    End Sub

    Private Sub btnPublish_Click(sender As Object, e As EventArgs) Handles btnPublish.Click
        Dim deleteFields = chkDropColumns.Items.Cast(Of ListItem).Where(Function(i) i.Selected).Select(Function(i) i.Value).ToList()
        Dim result As CompilerReturn = CompilerTools.Publish(FormControl.FormConfigInfo, deleteFields)
        ShowMessages(result)
        chkDropColumns.Visible = False
        btnPublish.Visible = False
        If result.IsSuccess Then
            ClientScript.RegisterStartupScript(GetType(String), "REFRESHEDITOR", "if (window.opener && window.opener.RefreshPage) window.opener.RefreshPage(); else if (window.parent && window.parent.RefreshPage) window.parent.RefreshPage();", True)
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ClientScript.RegisterStartupScript(GetType(String), "CLOSE", "window.close();", True)
    End Sub

End Class
