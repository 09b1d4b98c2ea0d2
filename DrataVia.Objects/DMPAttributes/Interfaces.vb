' The filter and sort contracts of the DataMapper (DrataVia.DataMapper): its Expressions and Sort modules build
' them, and DBContext and the providers of DrataVia.Providers take them. The old data layer (DrataVia.Data) has the same
' contracts, with setters, as DrataVia.Data.IFilter and friends; the compare types carry the same
' numbers there.
Namespace Global.DrataVia.DataMapper.DMPAttributes.Interfaces

    ''' <summary>
    ''' What the Expressions factories return; every filter is one.
    ''' </summary>
    Public Interface IExpression
    End Interface

    Public Interface IFilter
        Inherits IExpression
        ReadOnly Property PropertyName As String
    End Interface

    Public Interface ISortCriteria
        ReadOnly Property PropertyName As String
        ReadOnly Property Ascending As Boolean
    End Interface

    Public Interface IListFilter
        Inherits IFilter
        ReadOnly Property Type As CompareType
        ReadOnly Property Value As Object
        ReadOnly Property IgnoreCase As Boolean

        ''' <summary>
        ''' Ten comparisons, numbered as in DrataVia.Data.IListFilter. The other names are the
        ''' spellings callers use for them. Like and NotLike take the value as a pattern ("%abc%").
        ''' </summary>
        Enum CompareType As Short
            Equal = 0
            Greater = 1
            GreaterEqual = 2
            Less = 3
            LessEqual = 4
            [Like] = 5
            NotEqual = 6
            NotLike = 7
            IsNull = 8
            IsNotNull = 9

            Equals = Equal
            EqualTo = Equal
            Equal_To = Equal
            eEquals = Equal
            eEqualTo = Equal
            eq = Equal
            is_equal_to = Equal
            Igual = Equal
            [Is] = Equal

            GreaterThan = Greater
            GREATER_THAN = Greater
            GreatorThan = Greater
            Higher = Greater

            GreaterThanEqual = GreaterEqual
            GreaterThanEqualTo = GreaterEqual
            GreaterThanOrEqual = GreaterEqual
            GreaterOrEqual = GreaterEqual
            GREATER_OR_EQUAL_THAN = GreaterEqual
            GreatherOrEqualsThan = GreaterEqual
            HigherOrEqual = GreaterEqual
            MaiorOuIgual = GreaterEqual

            LessThan = Less
            LESS_THAN = Less
            LessThen = Less
            is_less_than = Less

            LessThanEqual = LessEqual
            LessThanEqualTo = LessEqual
            LessThanOrEqualTo = LessEqual
            LessOrEqual = LessEqual
            LesserOrEqual = LessEqual
            LESS_OR_EQUAL_THAN = LessEqual
            LessOrEqualsThan = LessEqual
            MenorOuIgual = LessEqual

            StringLike = [Like]
            IsLike = [Like]
            like_item = [Like]
            StartsWith = [Like]
            Contains = [Like]
            Contains_IgnoreCase = [Like]
            Contem = [Like]
            LikeContains = [Like]
            FullContains = [Like]
            InList = [Like]

            NotEquals = NotEqual
            Not_Equals = NotEqual
            not_equal = NotEqual
            ne = NotEqual
            DifferentFrom = NotEqual
            DIFFERENT = NotEqual

            NotStringLike = NotLike
            NotStartsWith = NotLike

            Null = IsNull
            IS_NULL = IsNull
            ItemEmpty = IsNull

            NotNull = IsNotNull
            IS_NOT_NULL = IsNotNull
            eNotNull = IsNotNull
            [IsNot] = IsNotNull
            ItemNotEmpty = IsNotNull
        End Enum
    End Interface

    ''' <summary>
    ''' Compares two properties of the same row.
    ''' </summary>
    Public Interface IListCompareFilter
        Inherits IFilter
        ReadOnly Property CompareToPropertyName As String
        ReadOnly Property Type As CompareType

        ''' <summary>
        ''' Numbered as IListFilter.CompareType, which has no Like here, so 5 is left out.
        ''' </summary>
        Enum CompareType As Short
            Equal = 0
            Greater = 1
            GreaterEqual = 2
            Less = 3
            LessEqual = 4
            NotEqual = 6

            EqualTo = Equal
            GreaterTo = Greater
            GreaterEqualTo = GreaterEqual
            LessTo = Less
            LessEqualTo = LessEqual
            NotEqualTo = NotEqual
        End Enum
    End Interface

    Public Interface IListInFilter
        Inherits IFilter
        ReadOnly Property Values As ArrayList
        ReadOnly Property NotIn As Boolean
    End Interface

    ''' <summary>
    ''' Both bounds are included.
    ''' </summary>
    Public Interface IListRangeFilter
        Inherits IFilter
        ReadOnly Property LowValue As Object
        ReadOnly Property HighValue As Object
    End Interface

End Namespace
