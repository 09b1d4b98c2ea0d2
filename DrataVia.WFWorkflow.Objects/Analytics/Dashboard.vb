' Classes here receive rows from the WFWorkflow stored procedures named in their attributes, each
' called with a start date, end date and process list. StepsReexec gives one execution count per
' step. ProcessDashboardItem holds a per-process, per-date item total. StartedItems and
' ClosedItems only pick a different procedure for that same row shape. DateInfo and DateValue
' normalise ItemDate to its month for grouping and display.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Analytics

    ''' <summary>
    ''' Média de movimentação por etapas (DashboardDataType.StepsReexec).
    ''' </summary>
    <Serializable>
    <DMPProcedureClass("WFWorkflow", "wpa_ListStepsReexec", "@STARTDATE;@ENDDATE;@PROCESSIDS")>
    Public Class StepsReexec
        ''' <summary>
        ''' Only ETA_N_CODIGO carries the id attribute in this class. The process columns are plain
        ''' values.
        ''' </summary>
        <DMPIdProperty("ETA_N_CODIGO", 0, False)> Public Overridable Property StepId As Integer
        <DMPProperty("ETA_C_NOME", 0, Nothing, False, False)> Public Overridable Property StepName As String
        <DMPProperty("PRO_N_CODIGO", 0, Nothing, False, False)> Public Overridable Property ProcessId As Integer
        <DMPProperty("PRO_C_NOME", 0, Nothing, False, False)> Public Overridable Property ProcessName As String
        <DMPProperty("EXECCOUNT", 0, Nothing, False, False)> Public Overridable Property ExecCount As Integer
    End Class

    ''' <summary>
    ''' Total de itens de um processo em um mês; base de StartedItems e ClosedItems.
    ''' </summary>
    <Serializable>
    Public MustInherit Class ProcessDashboardItem
        Implements IProcessDashboard

        ''' <summary>
        ''' ProcessId and ItemDate both carry the id attribute, so a row is identified by the pair
        ''' of process and date.
        ''' </summary>
        <DMPIdProperty("PRO_N_CODIGO", 0, False)> Public Overridable Property ProcessId As Integer Implements IProcessDashboard.ProcessId
        <DMPIdProperty("ITEMDATE", 0, False)> Public Overridable Property ItemDate As Date
        <DMPProperty("PRO_C_NOME", 0, Nothing, False, False)> Public Overridable Property ProcessName As String Implements IProcessDashboard.ProcessName
        <DMPProperty("TOTALITEMS", 0, Nothing, False, False)> Public Overridable Property TotalItems As Integer Implements IProcessDashboard.TotalItems

        ''' <summary>
        ''' Primeiro dia do mês de ItemDate.
        ''' </summary>
        Public ReadOnly Property DateInfo As Date Implements IProcessDashboard.DateInfo
            Get
                ' The day and the time of day are dropped. For example, day 18 of month 7 at 14:05
                ' becomes day 1 of month 7 at midnight.
                Return New Date(ItemDate.Year, ItemDate.Month, 1)
            End Get
        End Property

        Public ReadOnly Property DateValue As String Implements IProcessDashboard.DateValue
            Get
                ' Month 7 gives "07", the separator, then the four-digit year. The "/" is the
                ' current culture's date separator, so the text can vary by culture.
                Return DateInfo.ToString("MM/yyyy")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Itens criados por mês (DashboardDataType.StartedItems).
    ''' </summary>
    <Serializable>
    <DMPProcedureClass("WFWorkflow", "wpa_ListStartedItems", "@STARTDATE;@ENDDATE;@PROCESSIDS")>
    Public Class StartedItems
        Inherits ProcessDashboardItem
    End Class

    ''' <summary>
    ''' Itens finalizados por mês (DashboardDataType.ClosedItems).
    ''' </summary>
    <Serializable>
    <DMPProcedureClass("WFWorkflow", "wpa_ListClosedItems", "@STARTDATE;@ENDDATE;@PROCESSIDS")>
    Public Class ClosedItems
        Inherits ProcessDashboardItem
    End Class

End Namespace
