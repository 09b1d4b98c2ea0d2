' User control code-behind whose only behavior is handing the final submit click to the inherited
' base class.
Namespace WFWorkflow.Modules.UI
Partial Public Class policies
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

    ''' <summary>
    ''' Nothing is validated or saved here before the inherited call.
    ''' </summary>
    Protected Sub FinalsubmitClick(ByVal sender As Object, ByVal e As EventArgs) Handles finalsubmit.Click
        CloseAndRefresh()
    End Sub
   End Class
End Namespace
