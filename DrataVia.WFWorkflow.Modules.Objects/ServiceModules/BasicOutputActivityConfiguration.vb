Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules

Namespace ServiceModules
''' <summary>
''' Holds a fixed title and value, both read through the interface.
''' </summary>
Friend Class BasicOutputActivityConfiguration
    Implements IOutputActivityConfiguration

    Public Sub New(ByVal title As String, ByVal value As String)
        Me.Title = title
        Me.Value = value
    End Sub

    Private Property Title As String Implements IOutputActivityConfiguration.Title
    Private Property Value As String Implements IOutputActivityConfiguration.Value


End Class
End Namespace
