Namespace Schema
    ''' <summary>
    ''' Lista dos tipos de dados existentes para um Property de Parametro
    ''' </summary>
    Public Enum SchemaPropertyType As Integer
        ''' <summary>
        ''' NotSet is 0, the default for an unassigned value; this enum is Integer-based, not Short.
        ''' </summary>
        NotSet = 0
        [String] = 1
        [Integer] = 2
        [Decimal] = 3
        [Date] = 4
        [Time] = 5
        [DateTime] = 6
        [Boolean] = 7
        [FileName] = 8
        [Object] = 9
        [Enumerable] = 10
    End Enum

End Namespace
