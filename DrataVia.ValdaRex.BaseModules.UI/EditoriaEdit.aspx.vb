Imports DrataVia.Library
Imports DrataVia.Globalization
Imports SELVILOR.License
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' Dialog of the news sections' list (Editoria.aspx): adds a section, or edits the one whose
''' encrypted Id the list passes, with its name, readers and editors; it closes through
''' CloseAndRebind, which has the list rebind.
''' </summary>
Public Class EditoriaEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' 0 while the section is new; Save then adds it.
    ''' </summary>
    Private Property EditoriaId() As Integer
        Get
            If ViewState("EditoriaId") Is Nothing Then Return 0
            Return CInt(ViewState("EditoriaId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("EditoriaId", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The same licence and access checks as the list that opens this dialog.
            If Not Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12") Then
                Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/CentralNoticias/Editoria.aspx")
            TrataRegionalization()
            If Not String.IsNullOrEmpty(Request("Id")) Then
                RestoreValues(Encryption.DecNumber(Request("Id")))
            End If
        End If
        Page.Title = MngGlossary.GetText("editoria")
    End Sub

    Private Sub TrataRegionalization()
        lblnome.Text = Glossary.GetText("name")
        lblreaders.Text = Glossary.GetText("accesslist")
        lbleditors.Text = Glossary.GetText("editlist")
        reqnome.ErrorMessage = Glossary.GetText("required")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub RestoreValues(ByVal Id As Integer)
        Dim item As ValueObjects.Editoria = Management.Editoria.Load(Id)
        ' A section that is not found leaves the dialog empty, so saving adds a new one.
        If item Is Nothing OrElse item.Id < 1 Then Exit Sub
        EditoriaId = item.Id
        txtnome.Text = item.Nome
        lstreaders.SelectedValues = item.Readers
        lsteditors.SelectedValues = item.Editors
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub

        Dim item As New ValueObjects.Editoria
        If EditoriaId > 0 Then
            item = Management.Editoria.Load(EditoriaId)
        End If
        item.Nome = txtnome.Text
        item.Readers = lstreaders.SelectedValues
        item.Editors = lsteditors.SelectedValues

        ' Save returns 0 when the section could not be stored.
        If Management.Editoria.Save(item) = 0 Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Exit Sub
        End If
        EditoriaId = item.Id
        ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
    End Sub

End Class
