' Holds the identifier and names that describe one data source.
Namespace Objects
    Public Structure DataSourceInfo
        Public DataSourceId As Integer
        Public SourceIdentifier As String
        Public DataSourceName As String
    End Structure
End Namespace
