' Sets the page title on first load and shows, as a browser alert, whatever message the
' WFRegistration control raises when registration ends.
Imports System.Web.UI
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.Management

Public Class Registration2
    Inherits Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Call TrataRegionalization()
        End If
    End Sub

    Private Sub TrataRegionalization()
        Page.Title = MngGlossary.GetText("mydata")
    End Sub

    ''' <summary>
    ''' Failed is not checked, so success and failure messages are shown the same way.
    ''' </summary>
    Private Sub WFRegistration_SendRegistrationReturnMessage(Failed As Boolean, CompleteMessage As String) Handles WFRegistration.SendRegistrationReturnMessage
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Complete", "alert('" & CompleteMessage & "');", True)
    End Sub
End Class
