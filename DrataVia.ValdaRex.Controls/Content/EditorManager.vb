Imports System.Text
Imports System.Web.UI

Namespace Content
    ''' <summary>
    ''' Placed on the editor pages that the page editor opens in its dialog (Manager.ShowNewForm).
    ''' It closes that dialog and updates the page below it.
    ''' </summary>
    Public Class EditorManager
        Inherits Control

        ''' <summary>
        ''' Closes the dialog and reloads the page that opened it.
        ''' </summary>
        Public Sub CloseRefresh()
            RegisterCloseScript("w.location.href = w.location.href;")
        End Sub

        ''' <summary>
        ''' Closes the dialog and posts the page editor back for the content, so its block is
        ''' rebuilt (Manager.UpdateControls with "CONTENT" and the id).
        ''' </summary>
        Public Sub ClosePostBack(ByVal ContentId As Integer)
            RegisterCloseScript("if (w.PostBackPage) { w.PostBackPage('CONTENT" & ContentId & "'); } else { w.location.href = w.location.href; }")
        End Sub

        Private Sub RegisterCloseScript(ByVal ParentAction As String)
            Dim script As New StringBuilder
            script.AppendLine("(function(){")
            script.AppendLine("  var wnd = window.radWindow || (window.frameElement && window.frameElement.radWindow);")
            script.AppendLine("  var w = wnd && wnd.BrowserWindow ? wnd.BrowserWindow : (window.opener || window.parent);")
            script.AppendLine("  " & ParentAction)
            script.AppendLine("  if (wnd) { wnd.close(); } else if (window.opener) { window.close(); }")
            script.AppendLine("})();")
            Page.ClientScript.RegisterStartupScript(GetType(EditorManager), "EditorManagerClose", script.ToString(), True)
        End Sub

    End Class
End Namespace
