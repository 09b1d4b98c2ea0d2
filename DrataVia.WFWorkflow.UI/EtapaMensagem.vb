' A message module that keeps its configuration string as the HTML content of its editor control,
' so reading MessageConfig returns the editor's content and setting it replaces that content;
' ShowMessage and ProcessId do nothing.
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects

Public Class EtapaMensagem
    Inherits MessageModule

    Protected WithEvents HTMLContent As LorvavexHTMLEditor

    Public Overrides WriteOnly Property ProcessId As Integer
        Set(value As Integer)
        End Set
    End Property

    Public Overrides Sub ShowMessage(messageConfig As String, itemParams As Execucao.ItemParametro)
    End Sub

    Public Overrides Property MessageConfig As String
        Get
            Return Me.HTMLContent.Content
        End Get
        Set(value As String)
            Me.HTMLContent.Content = value
        End Set
    End Property
End Class
