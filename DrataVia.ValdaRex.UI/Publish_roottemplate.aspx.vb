' After a publish, shows a browser alert chosen by the "PUBLISHRESULT" session value: "ERROR",
' "ONAPPROVAL" and "PUBLISHED" each map to a glossary text, and any other value shows nothing. The
' value is not removed from the session, so the alert is registered again on each load while it
' remains.
Imports DrataVia.ValdaRex.Management

Public Class Publish1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not String.IsNullOrEmpty(Session("PUBLISHRESULT")) Then
            Select Case Session("PUBLISHRESULT")
                Case "ERROR"
                    ' All three cases use the key "PublishOK", so at most one alert is registered
                    ' per request; the final True makes the framework add the script tags.
                    Page.ClientScript.RegisterStartupScript(Page.GetType,
                                                            "PublishOK",
                                                            "alert('" & MngGlossary.GetText("publishednok") & "');",
                                                            True)

                Case "ONAPPROVAL"
                    Page.ClientScript.RegisterStartupScript(Page.GetType,
                                                            "PublishOK",
                                                            "alert('" & MngGlossary.GetText("approval") & "');",
                                                            True)
                Case "PUBLISHED"
                    Page.ClientScript.RegisterStartupScript(Page.GetType,
                                                            "PublishOK",
                                                            "alert('" & MngGlossary.GetText("publishedok") & "');",
                                                            True)

            End Select
        End If

    End Sub

End Class
