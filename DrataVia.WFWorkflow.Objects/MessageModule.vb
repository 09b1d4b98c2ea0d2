''' <summary>
''' Base web user control whose subclasses show a configured message for an item in a process.
''' </summary>
Public MustInherit Class MessageModule
    Inherits System.Web.UI.UserControl

    Public MustOverride WriteOnly Property ProcessId As Integer

    Public MustOverride Property MessageConfig As String

    Public MustOverride Sub ShowMessage(messageConfig As String, itemParams As WFWorkflow.Objects.Execucao.ItemParametro)
End Class
