' A workflow activity module that runs without user interaction and exports one stored form
' record. ExecMethod reads the activity's export configuration, finds the record and passes it,
' with the latest published form version, to LorvavexFormExport.ExportFormData. The record is
' found either by a key read from the workflow item's attachment, when IsCurrentItem is set, or by
' turning the configured filters into dynamic LINQ predicates and taking the first match.
' CurrentForm, FieldsMapping and FormFields load lazily and stay cached for the control's
' lifetime, so ModuleConfig must be set before any of them is first read.
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Monitoring.Events
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports System.Linq.Dynamic.Core

Public Class LorvavexFormJSON
    Inherits System.Web.UI.UserControl
    Implements IWFLModule
    Implements IWFLBlindExec

    Private _CurrentForm As Objects.PublishedForm
    ''' <summary>
    ''' Reads ModuleConfig.FormAlias, so it must not be read before ExecMethod assigns ModuleConfig;
    ''' once cached, it is not reloaded if ModuleConfig changes later.
    ''' </summary>
    Private ReadOnly Property CurrentForm As Objects.PublishedForm
        Get
            If _CurrentForm Is Nothing Then
                _CurrentForm = Management.PublishedForm.GetLastPublished(ModuleConfig.FormAlias)
            End If
            Return _CurrentForm
        End Get
    End Property

    Private Property ModuleConfig As Structs.FormWorkflowExportConfig

    Private _FieldsMapping As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Maps filter aliases to the key names used in the dynamic queries; an alias absent from the
    ''' map is used as it stands.
    ''' </summary>
    Private ReadOnly Property FieldsMapping() As Dictionary(Of String, String)
        Get
            If _FieldsMapping Is Nothing Then
                _FieldsMapping = Engine.Configuration.ConfigurationManager.GetKeyFieldsMapping(CurrentForm)
            End If
            Return _FieldsMapping
        End Get
    End Property

    Private _FormFields As IEnumerable(Of Structs.ControlConfig) = Nothing
    ''' <summary>
    ''' Field definitions used below to convert each filter value to its field's type.
    ''' </summary>
    Friend ReadOnly Property FormFields() As IEnumerable(Of Structs.ControlConfig)
        Get
            If _FormFields Is Nothing Then
                _FormFields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(CurrentForm, False)
            End If
            Return _FormFields
        End Get
    End Property

    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "7F8C6299-322C-45DF-ACA2-6A7DFDCB1117"
        End Get
    End Property

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ''' <summary>
    ''' GravaConfig stores nothing, and RecuperaConfig returns an empty string, so no per-activity
    ''' configuration passes through these hooks.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

    End Sub

    Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return String.Empty
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize
        Return
    End Sub

    ''' <summary>
    ''' ModuleConfig is assigned first because GetFormDataObject and CurrentForm both read it. Any
    ''' exception, including a missing record, is logged through Raise and returned as LockError
    ''' instead of propagating.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Try
            Dim atividade As DrataVia.WFWorkflow.Objects.Atividade = GetInfo(ExecParams.ItemInfo.AtividadeId)

            ModuleConfig = Engine.Workflow.Configuration.LorvavexFormExport.GetFormExportConfig(atividade)

            Dim dataObject As IFormsDataObject = GetFormDataObject(ExecParams)
            If dataObject Is Nothing Then
                ' A missing record is raised as an exception so that the catch below logs it with
                ' the activity and item ids.
                Throw New Exception($"Data Object not found on exec activity: {ExecParams.ItemInfo.AtividadeId} ItemId:{ExecParams.ItemInfo.ItemProcesso.Item.Id}!")
            End If

            Engine.Workflow.Configuration.LorvavexFormExport.ExportFormData(ModuleConfig,
                                                                        CurrentForm.Version,
                                                                        dataObject,
                                                                        ExecParams.ItemInfo.ItemProcesso.Item,
                                                                        ExecParams.ItemInfo.SubProcessId,
                                                                        ExecParams.ItemInfo.Processo.Id,
                                                                        ExecParams.ItemInfo.EtapaItem.EtapaId)
            Return RetornoAtividade.Concluido
        Catch ex As Exception
            Raise(DrataVia.Monitoring.EventTypes.Error, "LorvavexFormJSON ExecMethod", ex.ToString(), DrataVia.Monitoring.EventCodes.PortalBase_unexpected_exception_occurred, Nothing)
            Return RetornoAtividade.LockError
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when IsCurrentItem is false and no filters exist, or when the attachment
    ''' holds no key.
    ''' </summary>
    Private Function GetFormDataObject(ExecParams As ExecParametros) As IFormsDataObject
        Dim formDataManager As New DataManager(CurrentForm.FormId, CurrentForm.Version)

        If ModuleConfig.IsCurrentItem Then
            ' The key comes from the item's attachment at the path built from ModuleConfig; CInt
            ' throws if that value is not numeric.
            Dim pkValue = DrataVia.WFWorkflow.Services.ItemWorkflow.ReadAttachmentValue(ExecParams.ItemInfo.ItemProcesso.Item.Id,
                                                         ExecParams.ItemInfo.SubProcessId,
                                                         ModuleConfig.FormAlias,
                                                         Engine.Workflow.Configuration.LorvavexFormExport.GetPKAttachmentPath(ModuleConfig))
            If pkValue Is Nothing Then
                Return Nothing
            Else
                Return formDataManager.GetInfo(CInt(pkValue))
            End If
        ElseIf If(ModuleConfig.Filters?.Any, False) Then
            Dim formDataObjectList = formDataManager.GetBaseList

            ' Context parameters for this process, item, step and subprocess are set once, before
            ' any GetContextValue lookup in the loop.
            DrataVia.WFWorkflow.Services.Tools.SetContextParams(ExecParams.ItemInfo.ItemProcesso.ProcessoId,
                                             ExecParams.ItemInfo.ItemProcesso.Item.Id,
                                             ExecParams.ItemInfo.EtapaItem.Id,
                                             ExecParams.ItemInfo.SubProcessId)

            For Each filtro In ModuleConfig.Filters
                Dim pKey = filtro.Alias
                If FieldsMapping.ContainsKey(pKey) Then
                    pKey = FieldsMapping(pKey)
                End If
                ' Both markers become a NULL comparison with the configured operation; for
                ' example, alias "Status" mapped to "F3" with Operation "=" gives "F3 = NULL".
                If filtro.Value.ToString = "%%EMPTY%%" OrElse filtro.Value.ToString = "%%NULL%%" Then
                    formDataObjectList = formDataObjectList.Where($"{pKey} {filtro.Operation} NULL")
                Else
                    Dim filterContext As Object = Nothing
                    ' Only values starting with % are looked up in the context; if the lookup
                    ' returns Nothing, the literal filter value is used.
                    If filtro.Value.ToString.StartsWith("%") Then
                        filterContext = DrataVia.Library.ContextManagement.ContextManager.GetContextValue(filtro.Value.ToString)
                    End If
                    If filterContext Is Nothing Then
                        filterContext = filtro.Value
                    End If

                    'Convert filter value to field's type
                    filterContext = Lorvavex.Forms.UI.FormTools.GetTypedValue(FormFields, filtro.Alias, filterContext.ToString)
                    ' The typed value is passed as parameter @0, while pKey and Operation are
                    ' inserted as text. Conversion uses the unmapped Alias, but the query uses the
                    ' mapped key. Each filter adds another Where, so a record must match all of
                    ' them. For example, Operation ">=" with value "10" on a numeric field gives
                    ' "F2 >= @0" with 10.
                    formDataObjectList = formDataObjectList.Where($"{pKey} {filtro.Operation} @0", filterContext)
                End If
            Next

            ' The query runs here; when several records match, the first in the base list's order
            ' is returned.
            Return formDataObjectList.FirstOrDefault
        End If

        Return Nothing
    End Function
End Class
