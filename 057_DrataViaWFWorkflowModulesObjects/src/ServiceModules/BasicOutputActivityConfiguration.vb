Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules

Namespace ServiceModules
''' <summary>
''' Holds a fixed title and value. Only Title is reachable through the interface, and Value stays
''' private.
''' </summary>
Friend Class BasicOutputActivityConfiguration
    Implements IOutputActivityConfiguration

    Public Sub New(ByVal title As String, ByVal value As String)
        Me.Title = title
        Me.Value = value
    End Sub

    Private Property Title As String Implements IOutputActivityConfiguration.Title
    Private Property Value As String


End Class
End Namespace
