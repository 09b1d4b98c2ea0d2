Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.PortalCore.Handlers

''' <summary>
''' Exports the chosen process (Id) as its package, the zip of Domain.Export.ExportaProcesso, and hands the list that
''' opened the dialog the package's download link (Close(url)).
''' </summary>
Public Class ProcessoExport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The dialog follows the process list's admin rights.
        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Processos.aspx")
        Me.Title = Services.MngGlossary.GetText("export")

        ' ExportaProcesso answers an empty path when the process is missing or the export fails.
        Dim packagePath As String = Domain.Export.ExportaProcesso(Encryption.DecNumber(Request("Id")))
        If String.IsNullOrWhiteSpace(packagePath) Then
            lblmessage.Text = String.Format(Glossary.GetText("errnotfoundm", Nothing), Services.MngGlossary.GetText("process").ToLower())
        Else
            ' The link expires after five minutes, as the other export dialogs' links do.
            Dim downloadLink As String = DownloadHandler.GetLink(packagePath, Now.AddMinutes(5))
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Download", "Close('" & downloadLink & "');", True)
        End If
    End Sub

End Class
