' Filter testing one named property against an untyped Value by a comparison kind, with a flag for
' case-insensitive matching.
Option Strict

Public Interface IListFilter
    Inherits IFilter

    Property Value() As Object
    Property Type() As IListFilter.CompareType
    Property IgnoreCase() As Boolean

    Enum CompareType As Short
        Equal = 0
        Greater = 1
        GreaterEqual = 2
        Less = 3
        LessEqual = 4
        StringLike = 5
        NotEqual = 6
        NotStringLike = 7
        Null = 8
        NotNull = 9
    End Enum

End Interface
