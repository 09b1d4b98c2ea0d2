' Holds the state and parameter types the WFAnalytics module uses for its analytics grids.
' AnalyticsState keeps the page's tiles, list and filter types, and its current sort and
' drill-down details. SortDetails and BindDetails describe the sort and the selected levels. The
' Params classes all extend ProcessesParams, which supplies name, date-range, active/closed,
' ordering and user filters, and each subclass adds the ids it needs. Two ITemplate classes build
' SLA cell controls whose IDs come from a column name.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DrataVia.WFWorkflow.Data
Imports DrataVia.Library.Helpers
Imports DrataVia.WFWorkflow.JsResponses
Imports DrataVia.Library.Extensions.StringExtensions
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects.Analytics.List
Imports DrataVia.WFWorkflow.Services

Partial Public Class WFAnalytics
    Inherits ModuleFactory
    Partial Private Class AnalyticsState
        ''' <summary>
        ''' Per-page holder that groups the tile items, list and filter kinds, and the current sort
        ''' and bind details.
        ''' </summary>
        Public Property TilesNames() As IList(Of ItemAgrupador)
        Public Property ListType() As AnalyticsType
        Public Property FilterType() As FilterType
        Public Property CurrentSortDetails() As SortDetails
        Public Property CurrentBindDetails() As BindDetails
    End Class

    <Serializable>Public Class SortDetails
        Private _sortExpression As String = String.Empty

        Public Property SortExpression() As String
            Get
                Return _sortExpression
            End Get
            Set(value As String)
                ' Choosing the same expression again, ignoring case, cycles Direction from
                ' Ascending to Descending, then None, then back to Ascending. The stored
                ' expression keeps its first casing. A different expression replaces the stored
                ' one and leaves Direction unchanged. The value must not be Nothing, because
                ' ToLower is called on it.
                If _sortExpression.ToLower().Equals(value.ToLower()) Then
                    Select Case Direction
                        Case SortDirection.Ascending
                            Direction = SortDirection.Descending
                            Exit Select
                        Case SortDirection.Descending
                            Direction = SortDirection.None
                            Exit Select
                        Case SortDirection.None
                            Direction = SortDirection.Ascending
                            Exit Select
                    End Select
                Else
                    _sortExpression = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The initial None is always overwritten by the constructor before an instance is
        ''' returned.
        ''' </summary>
        Public Property Direction() As SortDirection = SortDirection.None
        Public Property SLASort() As Boolean = False
        Public Sub New(sortExpression As String)
            Me.SortExpression = sortExpression
            Me.Direction = SortDirection.Ascending
        End Sub

        Public Enum SortDirection
            None = 0
            Ascending = 1
            Descending = 2
        End Enum
    End Class

    <Serializable>Public Class BindDetails
        Public Property Level1Name() As String
        Public Property Level2Name() As String
        Public Property Level3Name() As String
        Public Property Level1Id() As Integer
        Public Property Level2Id() As Integer
        Public Sub New(level1Name As String, Optional level2Id As Integer = 0, Optional level2Name As String = Nothing, Optional level3Id As Integer = 0, Optional level3Name As String = Nothing)
            Me.Level1Name = level1Name
            Me.Level2Name = level2Name
            Me.Level3Name = level3Name
            ' Level1Id receives the level2Id argument and Level2Id receives the level3Id argument,
            ' so each id property is filled from the next level's parameter.
            Me.Level1Id = level2Id
            Me.Level2Id = level3Id
        End Sub
    End Class

    ''' <summary>
    ''' The date bounds start as Nothing. Derived classes inherit every filter here and add only
    ''' their own ids or paging values.
    ''' </summary>
    <Serializable>Public Class ProcessesParams
        Public Property Name() As String
        Public Property ExecDateStart() As DateTime? = Nothing
        Public Property ExecdateEnd() As DateTime? = Nothing
        Public Property CloseDateStart() As DateTime? = Nothing
        Public Property CloseDateEnd() As DateTime? = Nothing
        Public Property IncludeActive() As Boolean
        Public Property IncludeClosed() As Boolean
        Public Property OrderbyPropertyName() As String
        Public Property OrderbyAscending() As Boolean
        Public Property CurrentUserId() As Integer
    End Class

    <Serializable>Public Class StepsParams
        Inherits ProcessesParams
        Public Property ProcessId() As Integer
    End Class

    <Serializable>Public Class RequestsByStepParams
        Inherits ProcessesParams
        Public Property StepId() As Integer
        ''' <summary>
        ''' Paging values default to 0 until a caller sets them.
        ''' </summary>
        Public Property MaximumRows() As Integer = 0
        Public Property StartRowIndex() As Integer = 0
    End Class

    <Serializable>Public Class RolesParams
        Inherits ProcessesParams
    End Class

    <Serializable>Public Class RoleUsersParams
        Inherits ProcessesParams
        Public Property RoleId() As Integer
    End Class

    <Serializable>Public Class RequestsByUsersParams
        Inherits ProcessesParams
        Public Property RoleId() As Integer
        Public Property UserId() As Integer
        Public Property MaximumRows() As Integer = 0
        Public Property StartRowIndex() As Integer = 0
    End Class

    <Serializable>Public Class UsersParams
        Inherits ProcessesParams
    End Class

    ''' <summary>
    ''' Unlike the other parameter classes, this one is not marked Serializable.
    ''' </summary>
    Public Class FindParams
        Inherits ProcessesParams
        Public Property ItemWorkflowId() As Integer
    End Class

    Public Class LastLevelSLAOrder
        ''' <summary>
        ''' Index/key from collection
        ''' </summary>
        Public Property Index() As Integer
        ''' <summary>
        ''' Column/Item name
        ''' </summary>
        Public Property SLAName() As String
        ''' <summary>
        ''' Either SLAProcesso,SLAEtapa, Tempo or Tempo de Aprovação
        ''' </summary>
        Public Property Time() As Double

        Public Sub New(index As Integer, name As String, time As Double)
            Me.Index = index
            Me.SLAName = name
            Me.Time = time
        End Sub
    End Class

    ''' <summary>
    ''' Builds a Panel that wraps a Literal for one SLA column. For example, colname "SLAEtapa"
    ''' yields IDs "pnlBack-SLAEtapa" and "lblSLAEtapa".
    ''' </summary>
    Private Class SlaTemplate
        Implements ITemplate

        Protected pnlBack As Panel
        Protected lblPercentage As Literal
        Private colname As String

        Public Sub New(cName As String)
            Me.colname = cName
        End Sub

        Public Sub InstantiateIn(container As [Control]) _
            Implements ITemplate.InstantiateIn
            ' Each call replaces the fields, so they refer only to the controls made by the most
            ' recent InstantiateIn.
            Me.pnlBack = New Panel()
            Me.pnlBack.ID = "pnlBack-" & Me.colname
            Me.lblPercentage = New Literal()
            Me.lblPercentage.ID = "lbl" & Me.colname
            Me.pnlBack.Controls.Add(Me.lblPercentage)
            container.Controls.Add(Me.pnlBack)
        End Sub
    End Class

    ''' <summary>
    ''' Adds only the Literal, without a panel. Its ID, "lbl" plus the column name, matches the one
    ''' SlaTemplate uses for the same column.
    ''' </summary>
    Private Class SlaValueTemplate
        Implements ITemplate

        Protected lblPercentage As Literal
        Private colname As String

        Public Sub New(cName As String)
            Me.colname = cName
        End Sub


        Public Sub InstantiateIn(container As [Control]) _
            Implements ITemplate.InstantiateIn

            Me.lblPercentage = New Literal()
            Me.lblPercentage.ID = "lbl" & Me.colname
            container.Controls.Add(Me.lblPercentage)

        End Sub
    End Class

End Class
