' Toolbar user control shown only in edit mode or on configuration requests, with glossary titles
' and a container placeholder that follows the container list.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PageToolbar
    Inherits System.Web.UI.UserControl

#Region " Page Events "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Visibility and titles are set on the first request only, not on postbacks.
        If (Not IsPostBack) Then
            Me.Visible = False
            If (Management.Settings.Request.IsEditMode Or Management.Settings.Request.Action = ValueObjects.RequestSettings.RequestAction.Conf) Then Me.Visible = True

            If (Not (lbltoolbartitle) Is Nothing) Then lbltoolbartitle.Text = Management.MngGlossary.GetText("config")
            If (Not (lblapprovetitle) Is Nothing) Then lblapprovetitle.Text = Management.MngGlossary.GetText("appr")

        End If
    End Sub
#End Region

    Private Sub PageToolbar_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

        ' Runs at PreRender, after load and event handling, so the placeholder takes the list's
        ' final visibility.
        phcontainer.Visible = lstcontainers.Visible
    End Sub

End Class
