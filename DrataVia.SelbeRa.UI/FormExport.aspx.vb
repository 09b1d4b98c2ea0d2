' Exports the form named by the encrypted ID query value and has the browser fetch the file
' through the download page. The export path is mapped from the physical app-data folder to the
' app-data path with forward slashes, then encrypted; any failure is logged and a glossary message
' shown.
Namespace DrataVia.SelbeRa.UI
Public Class FormExport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim FormId As Integer = Library.Encryption.DecNumber(Request("ID"))

            ' A decoded id under 1 goes to the catch below, like any export failure.
            If FormId < 1 Then
                Throw New Exception("Form information not found!")
            End If

            Dim XMLFile As String = Engine.Exportation.Export(FormId)
            XMLFile = XMLFile.Replace(ValdaRex.Management.Settings.AppSettings.Paths.AppDataPhysical, ValdaRex.Management.Settings.AppSettings.Paths.AppData)
            XMLFile = XMLFile.Replace("\", "/")
            XMLFile = Library.Encryption.EncQueryStr(String.Format("{0}þNOEXPIREþ", XMLFile))

            Dim Script As String = String.Format("~/downloadfile.aspx?params={0}", XMLFile)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Download", "Close('" & Script & "');", True)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Export", ex.ToString, Monitoring.EventCodes.WF_Forms_Export_105000, Nothing)
            lblmessage.Text = Management.MngGlossary.GetText("E29")
        End Try
    End Sub
End Class
End Namespace
