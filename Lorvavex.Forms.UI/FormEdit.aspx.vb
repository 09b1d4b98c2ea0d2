' Sets the page title from a glossary entry and, once the embedded settings control reports a
' save, redirects to the main editor with the saved form's id encrypted into the query string.
Imports DrataVia.Library
Imports Lorvavex.Forms.Management

Partial Public Class FormEdit
    Inherits System.Web.UI.Page
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Page.Title = String.Format("{0} Web", MngGlossary.GetText("T58"))
        ltTitle.Text = Page.Title
    End Sub
    Private Sub FormSettings_Saved(sender As Object, e As FormSettings.FormSettingsSavedArgs) Handles FormSettings.Saved
        Response.Redirect(String.Format("Editor/MainEditor.aspx?id={0}", Encryption.EncNumber(e.FormId)))
    End Sub

End Class
