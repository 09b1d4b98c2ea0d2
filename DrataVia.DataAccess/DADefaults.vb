' Maps a DATypes value to a default .NET value: False for Boolean, 0 for the numeric types, an
' empty string for character types and Guid, and Nothing for the rest.
Imports DrataVia.DataAccess.Controls

Public Module DADefaults
    Public Function GetDefault(ByVal datype As DATypes) As Object
        Select Case datype
            Case DATypes.Binary
                Return Nothing
            Case DATypes.Boolean
                Return False
            Case DATypes.Byte, DATypes.Decimal, DATypes.Double, DATypes.Single, DATypes.Int16, DATypes.Int32, DATypes.Int64, DATypes.UInt16, DATypes.UInt32, DATypes.UInt64, DATypes.Currency, DATypes.SByte, DATypes.VarNumeric
                ' Returns an Integer 0 boxed as Object even for Decimal, Double or Int64, so
                ' callers needing the exact type must convert it.
                Return 0
            Case DATypes.Guid, DATypes.NVarchar, DATypes.Varchar, DATypes.Char, DATypes.NChar, DATypes.Text, DATypes.NText
                Return String.Empty
            Case DATypes.DateTime, DATypes.Time, DATypes.Date, DATypes.Timestamp
                Return Nothing
            Case DATypes.Cursor, DATypes.Object, DATypes.None
                Return Nothing
        End Select
        ' Any DATypes value not named in the cases above also yields Nothing.
        Return Nothing
    End Function
End Module
