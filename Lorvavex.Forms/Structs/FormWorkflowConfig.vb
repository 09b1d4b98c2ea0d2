' Plain serializable property bags that describe how a workflow activity relates to a form. They
' cover attachment aliases, tab and div display, email, export filters and data saving. The
' classes have no logic, so unset values keep .NET defaults: 0 for Integer, False for Boolean, and
' Nothing for strings, dictionaries and enumerables.
Imports Newtonsoft.Json
Namespace Structs
    <Serializable>
    Public Class FormWorkflowAnConfig
        Public Property ActivityId As Integer
        Public Property FormAlias As String
        Public Property AttachmentAlias As String
        ''' <summary>
        ''' If never assigned, this holds the enum's zero value.
        ''' </summary>
        Public Property SelectionType As FormWorkflowSelectionType
        Public Property SelectionArgument As String
        ''' <summary>
        ''' Div selections are stored as a single String, not a collection.
        ''' </summary>
        Public Property ShowDivs As String
        Public Property DisabledDivs As String
        Public Property EmailDest As String
        Public Property EmailTitle As String
        Public Property EmailContent As String
        Public Property CloseText As String
        ''' <summary>
        ''' An Integer that reads 0 when no service user was set.
        ''' </summary>
        Public Property ServiceUser As Integer

    End Class
    <Serializable>
    Public Class FormWorkflowExportConfig
        Public Property ActivityId As Integer
        Public Property Name As String
        Public Property FormAlias As String
        Public Property AttachmentAlias As String
        Public Property AddFileContent As Boolean
        Public Property IncludeChildren As Boolean
        Public Property IsCurrentItem As Boolean
        ''' <summary>
        ''' This may be Nothing. Code enumerating the filters must check for that first.
        ''' </summary>
        Public Property Filters As IEnumerable(Of ReportFilter)
    End Class
    <Serializable>
    Public Class FormWorkflowDataConfig
        Public Property ActivityId As Integer
        Public Property FormAlias As String
        Public Property AttachmentAlias As String
        Public Property SaveAsJSON As Boolean
        Public Property IsSingleItem As Boolean
        Public Property Filters As IEnumerable(Of ReportFilter)
    End Class
    <Serializable>
    Public Class FormMessageConfig
        ''' <summary>
        ''' This is the only class here without an ActivityId. It carries just the form, the
        ''' attachment and the visible divs.
        ''' </summary>
        Public Property FormAlias As String
        Public Property AttachmentAlias As String
        Public Property ShowDivs As String
    End Class
    <Serializable>
    Public Class FormWorkflowConfig
        Public Property ActivityId As Integer
        Public Property FormAlias As String
        Public Property AttachmentAlias As String
        Public Property AttachmentAccess As String
        Public Property SelectionType As FormWorkflowSelectionType
        Public Property SelectionArgument As String
        Public Property AllowPartialSave As Boolean
        Public Property FormFillOnly As Boolean
        ''' <summary>
        ''' Nothing until assigned. Callers must check before looking up keys.
        ''' </summary>
        Public Property FillFields As Dictionary(Of String, String)
        Public Property MessageTabTitle As String
        Public Property FormTabTitle As String
        Public Property MessageTabContent As String
        ''' <summary>
        ''' FormTabFirst and StartWithFormTab are separate flags and can be set independently. Both
        ''' default to False.
        ''' </summary>
        Public Property FormTabFirst As Boolean
        Public Property StartWithFormTab As Boolean
        Public Property SavePDFFile As Boolean
        Public Property ShowDivs As String
        Public Property DisabledDivs As String
        Public Property UpdateRoot As Boolean
    End Class
End Namespace
