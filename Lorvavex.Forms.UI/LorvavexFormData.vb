' Implements a non-interactive workflow activity that queries stored records of a published form,
' filters them by the activity's configured conditions and saves the matches as attachments of the
' workflow item. ExecMethod must set ModuleConfig first, because CurrentForm reads its FormAlias,
' and FieldsMapping and FormFields both derive from CurrentForm. Filters become
' System.Linq.Dynamic.Core string predicates with values typed through FormTools.GetTypedValue,
' and the query is materialized once when its results go to SaveDataAttachments.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Library

Imports System.Linq.Dynamic.Core

Public Class LorvavexFormData
    Inherits System.Web.UI.UserControl
    Implements IWFLModule
    Implements IWFLBlindExec

    ''' <summary>
    ''' Set only by ExecMethod, and must be set before CurrentForm is first read.
    ''' </summary>
    Private Property ModuleConfig As Lorvavex.Forms.Structs.FormWorkflowDataConfig
    Private _CurrentForm As Lorvavex.Forms.Objects.PublishedForm
    ''' <summary>
    ''' Loaded on first access and then cached for the life of this instance, so a later change to
    ''' ModuleConfig does not reload the form.
    ''' </summary>
    Private ReadOnly Property CurrentForm As Lorvavex.Forms.Objects.PublishedForm
        Get
            If _CurrentForm Is Nothing Then
                _CurrentForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(ModuleConfig.FormAlias)
            End If
            Return _CurrentForm
        End Get
    End Property
    Private _FieldsMapping As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Maps filter aliases to the key field names used in the query; aliases missing from it are
    ''' used as they are.
    ''' </summary>
    Private ReadOnly Property FieldsMapping As Dictionary(Of String, String)
        Get
            If _FieldsMapping Is Nothing Then
                _FieldsMapping = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetKeyFieldsMapping(CurrentForm)
            End If
            Return _FieldsMapping
        End Get
    End Property

    Private _FormFields As IEnumerable(Of Lorvavex.Forms.Structs.ControlConfig) = Nothing
    ''' <summary>
    ''' Field configurations of the current form, cached like CurrentForm and used to pick each
    ''' filter value's type.
    ''' </summary>
    Friend ReadOnly Property FormFields As IEnumerable(Of Lorvavex.Forms.Structs.ControlConfig)
        Get
            If _FormFields Is Nothing Then
                _FormFields = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(CurrentForm, False)
            End If
            Return _FormFields
        End Get
    End Property

#Region "[ CONSTRUCTOR ]"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "[ INTERFACE IMPLEMENTATIONS ]"

    ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "415973B1-A7FC-4CB1-B648-22933131141B"
        End Get
    End Property

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        'IMPORT/EXPORT NAO IMPLEMENTADO
    End Sub

    Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        'IMPORT/EXPORT NAO IMPLEMENTADO
        Return String.Empty
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        'Esta atividade não utiliza itens relacionados
        Return Nothing
    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Dim lstCfg = Lorvavex.Forms.Management.FormWorkflow.List(AtividadeId)
        If lstCfg IsNot Nothing AndAlso lstCfg.Any Then
            Lorvavex.Forms.Management.FormWorkflow.Delete(lstCfg.First())
        End If
        Return True
    End Function

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        'INICIALIZAÇÃO NAO APLICÁVEL AO MODULO
    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim ActivityInfo As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId)

            ModuleConfig = Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexFormData.GetFormDataConfig(ActivityInfo)

            ' Starting query over the current form version's records; the Where calls below only
            ' extend it, and ToArray further down materializes it.
            Dim result As IQueryable(Of Lorvavex.Forms.Interfaces.IFormsDataObject) = (New Lorvavex.Forms.Engine.FormControl.DataManager(CurrentForm.FormId, CurrentForm.Version)).GetBaseList

            DrataVia.WFWorkflow.Services.Tools.SetContextParams(ExecParams.ItemInfo.ItemProcesso.ProcessoId,
             ExecParams.ItemInfo.ItemProcesso.Item.Id, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.SubProcessId)

            ' Filters being Nothing makes the condition Nothing, which If treats as False, so no
            ' filter is applied. Each filter adds another Where, so all conditions must hold
            ' together.
            If ModuleConfig.Filters?.Any Then
                For Each filter As Lorvavex.Forms.Structs.ReportFilter In ModuleConfig.Filters
                    Dim fieldName As String = filter.Alias
                    If FieldsMapping.ContainsKey(fieldName) Then
                        fieldName = FieldsMapping(fieldName)
                    End If
                    ' Both %%EMPTY%% and %%NULL%% become a comparison with NULL using the
                    ' configured operation, e.g. field Name with "=" gives "Name = NULL".
                    If filter.Value.ToString = "%%EMPTY%%" OrElse filter.Value.ToString = "%%NULL%%" Then
                        result = result.Where(String.Format("{0} {1} NULL", fieldName, filter.Operation))
                    Else
                        Dim filterValue As Object = Nothing
                        ' A value starting with % is looked up as a context value; if the lookup
                        ' returns Nothing the literal value is used instead.
                        If filter.Value.ToString.StartsWith("%") Then
                            filterValue = DrataVia.Library.ContextManagement.ContextManager.GetContextValue(filter.Value.ToString)
                        End If
                        If filterValue Is Nothing Then
                            filterValue = filter.Value
                        End If
                        ' Typing uses the filter's original alias, not the mapped field name; e.g.
                        ' value "30" on an int field becomes Integer 30.
                        filterValue = FormTools.GetTypedValue(FormFields, filter.Alias, filterValue.ToString)
                        ' The value goes in as parameter @0 instead of being written into the
                        ' expression; with field Age and operation "=" this is Where("Age = @0",
                        ' 30).
                        result = result.Where(String.Format("{0} {1} @0", fieldName, filter.Operation), filterValue)
                    End If
                Next
            End If

            ' Every matching record is saved against the item, subprocess, process and step.
            Lorvavex.Forms.Engine.Workflow.Configuration.LorvavexFormData.SaveDataAttachments(ModuleConfig,
                                                                                      CurrentForm.Version,
                                                                                      result.ToArray(),
                                                                                      ExecParams.ItemInfo.ItemProcesso.Item,
                                                                                      ExecParams.ItemInfo.SubProcessId,
                                                                                      ExecParams.ItemInfo.Processo.Id, ExecParams.ItemInfo.EtapaItem.EtapaId)
            ' Concluido completes the step, unlike the waiting state returned by LorvavexAnForm.
            Return RetornoAtividade.Concluido
        Catch ex As Exception
            ' Any failure, including a missing form or an invalid filter expression, is logged and
            ' reported as Erro.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Exception, "LorvavexFormFill ExecMethod", ex.ToString, DrataVia.Monitoring.EventCodes.ModuleProcessErr, Nothing)
            Return RetornoAtividade.Erro
        End Try
    End Function


#End Region

End Class
