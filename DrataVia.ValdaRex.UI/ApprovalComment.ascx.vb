' Asks the publisher for an approval comment and then starts publishing through the page's Manager
' control. Page_Load skips the prompt and publishes at once in two cases: when the feature is
' switched off or not licensed, or when a comment was stored for the current page less than a
' minute ago. btnOK_Click saves any text that was entered and then also ends in CloseAndPublish.
' Page_Load and CloseAndPublish share the MyManager field.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Controls.Content
Imports System.Web.UI.WebControls

Public Class ApprovalComment
    Inherits System.Web.UI.UserControl

    Private MyManager As Manager

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not CheckComponent() Then
            CloseAndPublish()
            Exit Sub
        End If
        Dim ctrls As ArrayList = Library.Objects.ListFormObjectsByType(Me, "DrataVia.ValdaRex.Controls.Content.Manager")
        ' With no Manager on the form or no current page, the error is logged, the user is alerted
        ' and the prompt is hidden, and nothing is published.
        If ctrls.Count = 0 OrElse (Management.Settings.Request.CurrentPage Is Nothing) Then
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Exception, "Publish Comment", "Page manager not found", DrataVia.Monitoring.EventCodes.UnknownException, Nothing)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("publisherror") & "');", True)
            Me.pnlcomment.Visible = False
        Else
            MyManager = CType(ctrls(0), Manager)
            Dim comment As ValueObjects.ApprovalComment = Management.ApprovalComment.GetLastComment(Management.Settings.Request.CurrentPage.Id)
            If comment IsNot Nothing AndAlso comment.CommentId > 0 Then
                ' For example, a comment stamped 10:00:30, checked at 10:01:10, gives 10:01:30,
                ' which is later than now, so publishing starts without prompting.
                If comment.Timestamp.HasValue AndAlso comment.Timestamp.Value.AddMinutes(1) > Now Then
                    CloseAndPublish()
                    Exit Sub
                End If
            End If
            ' Texts are assigned only while the label is still empty.
            If Me.lblcomment.Text = "" Then
                Me.TrataRegionalization()
            End If
        End If
    End Sub

    Private Sub CloseAndPublish()
        ' MyManager is still Nothing when Page_Load calls this from its CheckComponent branch, so
        ' the Manager is looked up here; if there is none, only the panel is hidden.
        If MyManager Is Nothing Then
            Dim ctrls As ArrayList = Library.Objects.ListFormObjectsByType(Me, "DrataVia.ValdaRex.Controls.Content.Manager")
            If ctrls.Count > 0 Then MyManager = CType(ctrls(0), Manager)
        End If
        If MyManager IsNot Nothing Then
            MyManager.LoadedControl = ""
            MyManager.StartPublish()
        End If
        Me.pnlcomment.Visible = False
    End Sub

    Private Sub TrataRegionalization()
        Me.lblcomment.Text = MngGlossary.GetText("commentneeded")
        Me.btnOK.Text = MngGlossary.GetText("insertcomment")
        If Library.Settings.GetSetting(Of Boolean)("ValdaRex.RequirePublisherComment", False) Then
            Me.reqcomment.ErrorMessage = Globalization.Glossary.GetText("required", Nothing)
            Me.reqcomment.Enabled = True
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' A blank comment blocks publishing only when the require setting is on; otherwise
        ' publishing goes ahead with no comment stored.
        If Me.txtcomment.Text.Trim() = "" Then
            If Library.Settings.GetSetting(Of Boolean)("ValdaRex.RequirePublisherComment", False) Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Globalization.Glossary.GetText("required", Nothing) & "');", True)
            Else
                CloseAndPublish()
            End If
        Else
            Dim comment As New ValueObjects.ApprovalComment
            With comment
                .Commment = Me.txtcomment.Text
                .PageId = Management.Settings.Request.CurrentPage.Id
                .Timestamp = Now
            End With
            Management.ApprovalComment.Create(comment)
            CloseAndPublish()
        End If
    End Sub

    Private Function CheckComponent() As Boolean
        ' Either setting turns the prompt on, but only if the feature is licensed; AndAlso skips
        ' the license check when both settings are off.
        If (Boolean.Parse(CStr(Library.Settings.GetSetting(Of Boolean)("ValdaRex.RequestPublisherComment", False))) Or Boolean.Parse(CStr(Library.Settings.GetSetting(Of Boolean)("ValdaRex.RequirePublisherComment", False)))) AndAlso SELVILOR.License.Manager.IsFeatureLicensed("A7642549-6E88-46ae-9C3E-F23A955A3161") Then
            Return True
        End If
        Return False
    End Function

End Class
