' Groups the names a published process depends on into five string lists. Each list is created
' empty, so callers can add to it without checking for Nothing.
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Objects.Published

<Serializable()> _
Public Class PublishedProcessDependency

#Region "Properties"

    Public Property Users As List(Of String) = New List(Of String)()

    Public Property Forms As List(Of String) = New List(Of String)()

    Public Property WebServices As List(Of String) = New List(Of String)()

    Public Property RestApis As List(Of String) = New List(Of String)()

    Public Property Procedures As List(Of String) = New List(Of String)()

#End Region

End Class
