Namespace Structs
    ''' <summary>
    ''' What a report module shows: the list only, the list with charts, or the charts only.
    ''' </summary>
    Public Enum ReportModes
        ''' <summary>List; records open in a popup form.</summary>
        View = 0
        ''' <summary>List; records open in a form inside the page.</summary>
        Grid = 1
        ''' <summary>List; records open in a form inside the page, in a popup frame.</summary>
        GridPopUp = 2
        ''' <summary>List without editing.</summary>
        ListOnly = 3
        ''' <summary>List without editing, and the charts.</summary>
        Charts = 4
        Chart = 4
        ''' <summary>The charts only.</summary>
        OnlyCharts = 5
        ''' <summary>The charts with the list's filters.</summary>
        ChartWithFilters = 6
    End Enum

    ''' <summary>
    ''' Settings of the report module of a form, stored as JSON in the portal content.
    ''' </summary>
    <Serializable()>
    Public Class ReportModuleConfig
        Public Property ContentId As Integer
        Public Property FormAlias As String
        Public Property Title As String
        Public Property ReportMode As ReportModes
        Public Property ListOnLoad As Boolean
        Public Property PageSize As Integer
        Public Property AllowViewDetail As Boolean
        Public Property AllowAddNewRecord As Boolean
        Public Property ItemInsertText As String
        Public Property AllowExportXLS As Boolean
        Public Property AllowExportCSV As Boolean
        ''' <summary>
        ''' Role lists allowed to edit, delete and add records.
        ''' </summary>
        Public Property CanEdit As String
        Public Property CanDelete As String
        Public Property CanInsert As String
        ''' <summary>
        ''' Sections of the form shown when a record opens, separated by ";".
        ''' </summary>
        Public Property ShowSections As String
        Public Property Fields As IEnumerable(Of ReportField)
        Public Property Filters As IEnumerable(Of ReportFilter)
        Public Property OrderBy As IEnumerable(Of ReportOrder)
        Public Property Charts As IEnumerable(Of ReportChart)
    End Class

    ''' <summary>
    ''' One column of a report; FilterType NONE, SEARCH, RANGE or VALUES makes it a search field.
    ''' </summary>
    <Serializable()>
    Public Class ReportField
        Public Property [Alias] As String
        Public Property Title As String
        Public Property Order As Integer
        Public Property Format As String
        ''' <summary>
        ''' Database type of the field (nvarchar, int, datetime...), for its search field.
        ''' </summary>
        Public Property DBType As String
        Public Property FilterType As String
    End Class

    ''' <summary>
    ''' A fixed condition on the records (field alias, operation such as "==", value).
    ''' </summary>
    <Serializable()>
    Public Class ReportFilter
        Public Property Identifier As String
        Public Property [Alias] As String
        Public Property Operation As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' One sort key of a report.
    ''' </summary>
    <Serializable()>
    Public Class ReportOrder
        Public Property [Alias] As String
        Public Property Ascending As Boolean
        Public Property Order As Integer
    End Class

    ''' <summary>
    ''' One chart of a report: records grouped by GroupByField, valued by ValuesSource (COUNT, SUM,
    ''' MAX, MIN, AVG) of ValuesField.
    ''' </summary>
    <Serializable()>
    Public Class ReportChart
        Public Property Identifier As String
        Public Property Title As String
        Public Property Order As Integer
        Public Property ChartType As String
        Public Property Width As String
        Public Property Height As String
        Public Property CSSClass As String
        Public Property LegendType As String
        Public Property AddPct As Boolean
        Public Property GroupByField As String
        Public Property ValuesSource As String
        Public Property ValuesField As String
    End Class
End Namespace
