' Filter bounding one named property between LowValue and HighValue.
Option Strict

Public Interface IListRangeFilter
    Inherits IFilter

    Property LowValue() As Object
    Property HighValue() As Object

End Interface
