''' <summary>
''' Maps a database type string to a Type or attribute text, and builds property and private names
''' from a column and its Type.
''' </summary>
Public Interface IClassParserFormat
    Function FormatPropertyName(ByVal ColumnName As String, ByVal PropertyType As Type) As String
    Function GetTypeProperty(ByVal DBType As String) As Type
    Function GetAttributeTypeDB(ByVal DBType As String) As String
    Function FormatPrivateName(ByVal ColumnName As String, ByVal PropertyType As Type) As String
End Interface
