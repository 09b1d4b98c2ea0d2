' Declares the pager options: two bit-flag sets for separators and navigation links, and a plain
' choice of root element.
Imports DrataVia.Globalization
Imports Telerik.Web.UI

#Region "Enumerations"
<Flags>
Public Enum SeparatorOption As Int32
    None = 0
    PageNumbers = 1
    PreviousAndNext = 2
    FirstAndLast = 4
    Etc = 8
    ''' <summary>
    ''' Each composite member is an OR of the single bits above, so All equals 15.
    ''' </summary>
    Arrows = PreviousAndNext Or FirstAndLast
    Numbers = PageNumbers Or Etc
    All = Arrows Or Numbers
End Enum

<Flags>
Public Enum NavigationOption As Int32
    None = 0
    FirstAndLastAlways = 1
    PreviousAndNextAlways = 2
    Etc = 4
    FirstAndLastNeededOnly = 8
    PreviousAndNextNeededOnly = 16
    AllAlways = FirstAndLastAlways Or PreviousAndNextAlways Or Etc
    AllNeededOnly = FirstAndLastNeededOnly Or PreviousAndNextNeededOnly Or Etc
End Enum

#End Region

Public Enum PagingRootElement As Int32
    Div
    P
    Ul
End Enum
