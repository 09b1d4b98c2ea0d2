' Filter pairing PropertyName with a second property name and a comparison kind.
Option Strict

Public Interface IListCompareFilter
    Inherits IFilter

    Property CompareToPropertyName() As String
    Property Type() As IListCompareFilter.CompareType

    Enum CompareType As Short
        Equal = 0
        Greater = 1
        GreaterEqual = 2
        Less = 3
        LessEqual = 4
        ''' <summary>
        ''' Numbers match those in IListFilter.CompareType for shared names; 5 is skipped.
        ''' </summary>
        NotEqual = 6
    End Enum

End Interface
