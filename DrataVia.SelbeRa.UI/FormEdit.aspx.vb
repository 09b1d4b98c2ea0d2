' Sets the page and heading title from glossary text T58; after the settings control saves a form,
' redirects to the editor with the form's area and id encrypted.
Imports System.Web.UI

Namespace DrataVia.SelbeRa.UI
Public Class FormEdit
    Inherits System.Web.UI.Page

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Page.Title = String.Format("{0} Web", Management.MngGlossary.GetText("T58"))

        ltTitle.Text = Page.Title
    End Sub

    Private Sub FormSettings_Saved(ByVal sender As Object, ByVal e As FormSettings.FormSettingsSavedArgs) Handles FormSettings.Saved
    
        'get encrypted id
        Dim Id As String = Library.Encryption.EncNumber(e.Form.Id)

        ' The one encrypted form id fills both ID and FORMID.
        Response.Redirect(String.Format("Editor/MainEditor.aspx?AREAID={0}&ID={1}&FORMID={2}", Library.Encryption.EncNumber(e.Form.AreaId), Id, Id))

    End Sub

End Class
End Namespace
