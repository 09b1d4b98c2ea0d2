Imports System.ComponentModel.Composition
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Listagens

Namespace Extensions


    ''' <summary>
    ''' InheritedExport makes every concrete subclass a MEF export without its own attribute, so
    ''' ListProviders discovers it.
    ''' </summary>
    <InheritedExport()>
    Public MustInherit Class WorkspaceListColumnProvider

        ''' <summary>
        ''' Implement this method to render workspace list cell contents.
        ''' </summary>
        ''' <param name="info">The workspace list item information.</param>
        ''' <returns>A string with the desired html markup.</returns>
        Protected Friend MustOverride Function GetCellContent(info As WorkspaceListItemInfo) As String

        ''' <summary>
        ''' Implement this method to provide a control for the workspace list cell render process.
        ''' </summary>
        ''' <param name="info">The workspace list item information.</param>
        ''' <returns>A Control object instance.</returns>
        Public Overridable Function GetCellControl(info As WorkspaceListItemInfo) As Control
            ' A Nothing from GetCellContent becomes an empty literal, so an override of
            ' GetCellContent alone always yields a control.
            Return New LiteralControl() With {.Text = If(GetCellContent(info), String.Empty)}
        End Function

        ''' <summary>
        ''' Defines which workspace list mode will process this column.
        ''' </summary>
        ''' <remarks>Defaults to Any.</remarks>
        Protected Friend Overridable ReadOnly Property Mode As WorkspaceListMode
            Get
                ' _Mode is only ever set by its initializer, so every list mode processes this
                ' column unless a subclass overrides Mode.
                Return _Mode
            End Get
        End Property

        ''' <summary>
        ''' Values are bit flags meant to be combined and tested with And; a new mode needs a fresh
        ''' power of two.
        ''' </summary>
        <Flags>
        Public Enum WorkspaceListMode
            None = &H0
            Inbox = &H1
            MyItems = &H2
            Observed = &H4
            ''' <summary>
            ''' Any is Inbox Or MyItems Or Observed, 1 + 2 + 4 = 7; extend it when a mode is added.
            ''' </summary>
            Any = &H7
            ' Nome usado pela área de trabalho (DrataVia.WFWorkflow.UI) para a lista dos itens observados.
            Observers = Observed
        End Enum

        ''' <summary>
        ''' Whether this column is processed by the given list mode (Mode holds it).
        ''' </summary>
        Public Function [Implements](listMode As WorkspaceListMode) As Boolean
            Return (Mode And listMode) <> WorkspaceListMode.None
        End Function

        ''' <summary>
        ''' Workspace List Column Title, this will be displayed on the column header.
        ''' </summary>
        Public MustOverride ReadOnly Property ColumnTitle As String

        ''' <summary>
        ''' Workspace List Column Key, this should be unique, it will identify each.
        ''' </summary>
        Public ReadOnly Property ColumnKey As String = String.Format("_PROVIDER_{0}", Guid.NewGuid.ToString())
        Private _Mode As WorkspaceListMode = WorkspaceListMode.Any

        ''' <summary>
        ''' A value type, so each provider receives its own copy; the Listagem.Item is private and
        ''' only the ids and mode are exposed.
        ''' </summary>
        Public Structure WorkspaceListItemInfo

            ''' <summary>
            ''' The current workspace list mode.
            ''' </summary>
            Public ReadOnly Property Mode As WorkspaceListColumnProvider.WorkspaceListMode
                Get
                    Return _Mode
                End Get
            End Property

            Public Sub New(mode As WorkspaceListColumnProvider.WorkspaceListMode, item As Listagem.Item)
                _Mode = mode
                _ItemWorkflowId = item.ItemWorkflowId
                ' CInt converts EtapaItemId here, so a value that cannot become an Integer throws
                ' while the info is built, before any provider runs.
                _StepItemId = CInt(item.EtapaItemId)
                _ProcessId = item.IdProcesso
                _Item = item
            End Sub

            ''' <summary>
            ''' The current item workflow id.
            ''' </summary>
            Public ReadOnly Property ItemWorkflowId As Integer
                Get
                    Return _ItemWorkflowId
                End Get
            End Property

            ''' <summary>
            ''' The current process id.
            ''' </summary>
            Public ReadOnly Property ProcessId As Integer
                Get
                    Return _ProcessId
                End Get
            End Property

            ''' <summary>
            ''' The current item workflow's current step id.
            ''' </summary>
            Public ReadOnly Property StepItemId As Integer
                Get
                    Return _StepItemId
                End Get
            End Property

            ''' <summary>
            ''' The current item workflow list information.
            ''' </summary>
            Private ReadOnly Property Item As Listagem.Item
                Get
                    Return _Item
                End Get
            End Property

            Private _Mode As WorkspaceListColumnProvider.WorkspaceListMode
            Private _ItemWorkflowId As Integer
            Private _ProcessId As Integer
            Private _StepItemId As Integer
            Private _Item As Listagem.Item

        End Structure

        ''' <summary>
        ''' Discovery runs through MEFHelper on each call; no list is cached in this class.
        ''' </summary>
        Public Shared Function ListProviders() As IEnumerable(Of WorkspaceListColumnProvider)
            Return DrataVia.Library.MEFHelper.List(Of WorkspaceListColumnProvider)(True)
        End Function

    End Class

End Namespace
