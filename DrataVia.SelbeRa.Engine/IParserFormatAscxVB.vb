''' <summary>
''' Resolves a protected member's Type from text and formats that member's name using the resolved
''' Type.
''' </summary>
Public Interface IParserFormatAscxVB
    Function GetTypeProtectedName(ByVal ProtectedType As String) As Type
    Function FormatProtectedName(ByVal ProtectedName As String, ByVal ProtectedType As Type) As String
End Interface
