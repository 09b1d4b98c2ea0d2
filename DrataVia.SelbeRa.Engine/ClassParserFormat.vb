''' <summary>
''' The default naming and typing of the generated value object classes: a property keeps the
''' column's name, its field is the name with a leading underscore, and the form's column types
''' (int, varchar, nvarchar, char, nchar, text, ntext, datetime, decimal, uniqueidentifier)
''' map to .NET types and DATypes; any other type is a String.
''' </summary>
Public Class ClassParserFormat
    Implements IClassParserFormat

    Public Function FormatPropertyName(ByVal ColumnName As String, ByVal PropertyType As Type) As String Implements IClassParserFormat.FormatPropertyName
        Return ColumnName
    End Function

    Public Function FormatPrivateName(ByVal ColumnName As String, ByVal PropertyType As Type) As String Implements IClassParserFormat.FormatPrivateName
        Return "_" & ColumnName
    End Function

    Public Function GetTypeProperty(ByVal DBType As String) As Type Implements IClassParserFormat.GetTypeProperty
        Select Case DBType.ToLower
            Case "int"
                Return GetType(Integer)
            Case "datetime"
                Return GetType(Date)
            Case "decimal"
                Return GetType(Decimal)
            Case Else
                Return GetType(String)
        End Select
    End Function

    ''' <summary>
    ''' The DATypes member, written as code for the DbType attribute.
    ''' </summary>
    Public Function GetAttributeTypeDB(ByVal DBType As String) As String Implements IClassParserFormat.GetAttributeTypeDB
        Dim daType As String
        Select Case DBType.ToLower
            Case "int"
                daType = "Int32"
            Case "datetime"
                daType = "DateTime"
            Case "decimal"
                daType = "Decimal"
            Case "varchar"
                daType = "Varchar"
            Case "char"
                daType = "Char"
            Case "nchar"
                daType = "NChar"
            Case "text"
                daType = "Text"
            Case "ntext"
                daType = "NText"
            Case "uniqueidentifier"
                daType = "Guid"
            Case Else
                daType = "NVarchar"
        End Select
        Return "DrataVia.DataAccess.Controls.DATypes." & daType
    End Function

End Class
