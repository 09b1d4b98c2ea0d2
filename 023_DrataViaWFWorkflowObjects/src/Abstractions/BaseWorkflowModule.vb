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
        Public MustOverride ReadOnly Property CategoryOrder As Integer Implements IWorkflowModule.CategoryOrder
        Public MustOverride ReadOnly Property Description As String Implements IWorkflowModule.Description
        Public MustOverride ReadOnly Property OutputType As OutputTypes Implements IWorkflowModule.OutputType
        Public MustOverride ReadOnly Property HasInboundConnection As Boolean Implements IWorkflowModule.HasInboundConnection
        Public MustOverride ReadOnly Property Enabled As Boolean Implements IWorkflowModule.Enabled
        Public MustOverride ReadOnly Property DesignEnabled As Boolean Implements IWorkflowModule.DesignEnabled
        Public MustOverride ReadOnly Property ConfigURL As String Implements IWorkflowModule.ConfigURL
        Public MustOverride ReadOnly Property ModuleControl As String Implements IWorkflowModule.ModuleControl
        Public MustOverride ReadOnly Property ScheduleEnabled As Boolean Implements IWorkflowModule.ScheduleEnabled
        Public MustOverride ReadOnly Property Level As TimelineLevels Implements IWorkflowModule.Level

        Public MustOverride Sub Delete(activity As IActivity) Implements IWorkflowModule.Delete
        Public MustOverride Function GetRelatedActivities(activity As IActivity) As IEnumerable(Of Integer) Implements IWorkflowModule.GetRelatedActivities
        Public MustOverride Function GetRelatedItems(activity As IActivity) As IEnumerable(Of RelatedItemsInfo) Implements IWorkflowModule.GetRelatedItems
        Public MustOverride Sub UpdateConfiguration(ByRef activity As IActivity, ItemMapping As ImportMapping) Implements IWorkflowModule.UpdateConfiguration
        Public MustOverride Sub ExportFiles(activity As IActivity, filesPath As String) Implements IWorkflowModule.ExportFiles
        Public MustOverride Sub ImportFiles(ByRef activity As IActivity, filesPath As String) Implements IWorkflowModule.ImportFiles
        Public MustOverride Function Execute(context As IExecutionContext) As IModuleExecutionResult Implements IWorkflowModule.Execute

    End Class

End Namespace
