Namespace Controls
    ''' <summary>
    ''' Time, the unsigned types, SByte, VarNumeric, Cursor and None have no mapping in the
    ''' SQLServer provider and throw there.
    ''' </summary>
    Public Enum DATypes
        [Boolean]
        [Byte]
        [Binary]
        [DateTime]
        [Decimal]
        [Double]
        [Single]
        [Guid]
        [Int16]
        [Int32]
        [Int64]
        [Object]
        [NVarchar]
        [Time]
        [UInt16]
        [UInt32]
        [UInt64]
        [Varchar]
        [Char]
        [Currency]
        [Date]
        [SByte]
        [NChar]
        [VarNumeric]
        [Text]
        [NText]
        [Timestamp]
        [Cursor]
        [None]
    End Enum


End Namespace
