' An admin-only page that takes an uploaded menu file and saves it under the portal's data folder.
' It imports the file as a menu with the typed alias and marks that menu as non-system. Page_Load
' keeps the decoded portal id in ViewState, and the OK handler needs it, doing nothing while it is
' 0. On success a client script closes the dialog; on failure the page shows an alert.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.ValdaRex.PortalCore.Security


Partial Public Class MenuImp
    Inherits System.Web.UI.Page


    Private Property PortalID() As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                ' Returning Nothing from an Integer property gives 0, which btnok_Click reads as
                ' "no portal".
                Return Nothing
            Else
                Return CInt(ViewState("PortalID"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalID", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Menus/Menus.aspx")
        If Not IsPostBack Then
            If Not String.IsNullOrEmpty(Request("portalid")) Then
                ' The query string is read only on first load, so ViewState carries the id across
                ' postbacks.
                PortalID = Encryption.DecNumber(Request("portalid"))
            End If
            TrataRegionalization()
        End If
        Page.Title = String.Format(MngGlossary.GetText("import"), MngGlossary.GetText("menu").ToLower)
    End Sub

    Private Sub TrataRegionalization()
        lblalias.Text = Glossary.GetText("msgalias", Nothing)
        reqalias.ErrorMessage = Glossary.GetText("required", Nothing)
        vlalias.ErrorMessage = MngGlossary.GetText("errformat")
        lblfile.Text = Glossary.GetText("file", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        reqfile.ErrorMessage = Glossary.GetText("required", Nothing)
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If PortalID <> 0 Then
            ' Only names ending in "info" in any case pass: "main.menuinfo" is accepted, while
            ' "main.xml" gets the alert.
            If Not uploadfile.FileName.ToLower.EndsWith("info") Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("menu").ToLower) + "');", True)
                Exit Sub
            End If

            ' The portal path's SubPortal segment is swapped for the AppData segment, then the
            ' uploaded file name is appended.
            Dim sPath As String = Portal.GetPath(PortalID).Replace(Management.Settings.AppSettings.Paths.SubPortal, Management.Settings.AppSettings.Paths.AppData) + uploadfile.FileName
            sPath = Server.MapPath(sPath)

            Dim Impersonate As String = Impersonation.StartImpersonation(Library.Settings.GetSetting("WFFramework.Security.Credentials", ""))
            Try
                uploadfile.SaveAs(sPath)
            Finally
                ' Impersonation is ended only when a non-empty token came back, even if SaveAs
                ' throws.
                If Impersonate <> "" Then Impersonation.EndImpersonation(Impersonate)
            End Try

            Dim idMenu As Integer = Menu.Export.MenuConfig.ImportFromFile(sPath, txtalias.Text, PortalID)
            ' An id of 0 or below gets the same alert as a wrong file name.
            If idMenu > 0 Then
                Dim menuInfo As Objects.Menu = Menu.Management.MenuConfig.GetInfo(idMenu)
                menuInfo.SystemMenu = False
                Menu.Management.MenuConfig.Update(menuInfo)
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)
            Else
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" + String.Format(Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("menu").ToLower) + "');", True)
            End If
        End If
    End Sub

End Class
