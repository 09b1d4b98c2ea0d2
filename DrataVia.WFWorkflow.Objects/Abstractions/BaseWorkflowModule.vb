' Defines the abstract base that workflow modules derive from to meet IWorkflowModule. Through
' InheritedExport, MEF exports every subclass under the BaseWorkflowModule contract without the
' subclass declaring it. Subclasses must supply the identity, display, output and level
' properties, Execute, and the configuration update and file import and export steps. The other
' members have defaults: category order 0, an empty description, inbound connections allowed,
' design enabled, scheduling off, a delete that does nothing, and empty related lists.
Imports System.ComponentModel.Composition
Imports DrataVia.WFWorkflow.Objects.Abstractions.Enums

Namespace Abstractions

    ''' <summary>
    ''' Base dos módulos de workflow. Cada classe derivada é exportada pelo MEF como
    ''' BaseWorkflowModule e listada pelo gerenciador de módulos do domínio.
    ''' </summary>
    <InheritedExport(GetType(BaseWorkflowModule))>
    Public MustInherit Class BaseWorkflowModule
        Implements IWorkflowModule

        Public MustOverride ReadOnly Property Order As Integer Implements IWorkflowModule.Order
        Public MustOverride ReadOnly Property Identifier As String Implements IWorkflowModule.Identifier
        Public MustOverride ReadOnly Property Title As String Implements IWorkflowModule.Title
        Public MustOverride ReadOnly Property Icon As String Implements IWorkflowModule.Icon
        Public MustOverride ReadOnly Property Category As String Implements IWorkflowModule.Category
        ''' <summary>
        ''' Defaults to 0 for every module that does not override it.
        ''' </summary>
        Public Overridable ReadOnly Property CategoryOrder As Integer Implements IWorkflowModule.CategoryOrder
            Get
                Return 0
            End Get
        End Property
        Public Overridable ReadOnly Property Description As String Implements IWorkflowModule.Description
            Get
                Return String.Empty
            End Get
        End Property
        Public MustOverride ReadOnly Property OutputType As OutputTypes Implements IWorkflowModule.OutputType
        ''' <summary>
        ''' Defaults to True, so a module that takes no inbound connection must override this to
        ''' return False.
        ''' </summary>
        Public Overridable ReadOnly Property HasInboundConnection As Boolean Implements IWorkflowModule.HasInboundConnection
            Get
                Return True
            End Get
        End Property
        Public MustOverride ReadOnly Property Enabled As Boolean Implements IWorkflowModule.Enabled
        Public Overridable ReadOnly Property DesignEnabled As Boolean Implements IWorkflowModule.DesignEnabled
            Get
                Return True
            End Get
        End Property
        Public MustOverride ReadOnly Property ConfigURL As String Implements IWorkflowModule.ConfigURL
        Public MustOverride ReadOnly Property ModuleControl As String Implements IWorkflowModule.ModuleControl
        ''' <summary>
        ''' Defaults to False, so scheduling has to be switched on by each module that supports it.
        ''' </summary>
        Public Overridable ReadOnly Property ScheduleEnabled As Boolean Implements IWorkflowModule.ScheduleEnabled
            Get
                Return False
            End Get
        End Property
        Public MustOverride ReadOnly Property Level As TimelineLevels Implements IWorkflowModule.Level

        ''' <summary>
        ''' Does nothing by default, so a module that keeps data of its own per activity must
        ''' override this for that data to be removed.
        ''' </summary>
        Public Overridable Sub Delete(activity As IActivity) Implements IWorkflowModule.Delete
        End Sub
        ''' <summary>
        ''' Each call returns a new empty list, never Nothing, so callers can enumerate the result
        ''' without a null check.
        ''' </summary>
        Public Overridable Function GetRelatedActivities(activity As IActivity) As IEnumerable(Of Integer) Implements IWorkflowModule.GetRelatedActivities
            Return New List(Of Integer)
        End Function
        ''' <summary>
        ''' Like GetRelatedActivities, this returns a new empty list rather than Nothing.
        ''' </summary>
        Public Overridable Function GetRelatedItems(activity As IActivity) As IEnumerable(Of RelatedItemsInfo) Implements IWorkflowModule.GetRelatedItems
            Return New List(Of RelatedItemsInfo)
        End Function
        ''' <summary>
        ''' Activity is passed ByRef, so an implementation may replace the caller's activity
        ''' reference, not just change its contents.
        ''' </summary>
        Public MustOverride Sub UpdateConfiguration(ByRef activity As IActivity, ItemMapping As ImportMapping) Implements IWorkflowModule.UpdateConfiguration
        Public MustOverride Sub ExportFiles(activity As IActivity, filesPath As String) Implements IWorkflowModule.ExportFiles
        ''' <summary>
        ''' ByRef here too, so the imported activity can be swapped for a new instance that the
        ''' caller then sees.
        ''' </summary>
        Public MustOverride Sub ImportFiles(ByRef activity As IActivity, filesPath As String) Implements IWorkflowModule.ImportFiles
        Public MustOverride Function Execute(context As IExecutionContext) As IModuleExecutionResult Implements IWorkflowModule.Execute

        ''' <summary>
        ''' Chamado pela instalação dos módulos depois de gravar o registro do módulo, para o módulo
        ''' completar a sua configuração. Por padrão não faz nada.
        ''' </summary>
        Public Overridable Sub FinishSetup(moduleInfo As Modulo)
        End Sub

    End Class

End Namespace
