' On every load, fills the admin start page's title, greeting and four shortcut sections with
' texts looked up by key through MngGlossary.GetText, not fixed labels.
Imports DrataVia.ValdaRex.Management

Public Class AdminPage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on postbacks too, so every text is set again on each request.
        TrataRegionalization()
    End Sub

#Region " Esta parte cuida da Regionalização "
    Private Sub TrataRegionalization()
        Me.Page.Header.Title = MngGlossary.GetText("start")
        ' The greeting is set only when Settings.CurrentUser is present; otherwise lbluser keeps
        ' whatever text the markup gives it.
        If (Not Settings.CurrentUser Is Nothing) Then
            lbluser.Text = String.Format("{0}, {1}!", MngGlossary.GetText("hello"), Settings.CurrentUser.ToString)
        End If
        litAtalhos.Text = MngGlossary.GetText("msgwhatyouwant")
        litCriarProcessos.Text = MngGlossary.GetText("createmanageprocess")
        litMsgProcessos.Text = MngGlossary.GetText("msglinkprocess")
        ' The four access labels share the one "access" key.
        lblAcessarProcessos.Text = MngGlossary.GetText("access")

        litCriarFormularios.Text = MngGlossary.GetText("createmanageform")
        litMsgForms.Text = MngGlossary.GetText("msglinkforms")
        lblAcessarForms.Text = MngGlossary.GetText("access")

        litCriarPaginas.Text = MngGlossary.GetText("createmanagepage")
        litMsgPaginas.Text = MngGlossary.GetText("msglinkpages")
        lblAcessarPaginas.Text = MngGlossary.GetText("access")

        litCriarMenus.Text = MngGlossary.GetText("createmanagemenu")
        litMsgMenus.Text = MngGlossary.GetText("msglinkmenus")
        lblAcessarMenus.Text = MngGlossary.GetText("access")
    End Sub
#End Region

End Class
