' Implements a non-interactive workflow activity that cancels pending offline forms. The
' per-activity configuration is kept through the Management.OfflineFormConfig service: GravaConfig
' stores it, RecuperaConfig returns it, DeleteItem removes it, and the documentation methods read
' it back. When the workflow runs the activity, ExecMethod loads that configuration. It then
' deletes every offline form record for the configured form on the current workflow item. Any
' failure, including a missing configuration, is logged and reported as a negative activity
' result, not thrown to the caller.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.Monitoring
Imports NUI = SELVILOR.Alvitix.Lorvavex.Objects.OfflineFormConfig
Imports WMOF = SELVILOR.Alvitix.Lorvavex.Management.OfflineForm
Imports WMOFC = SELVILOR.Alvitix.Lorvavex.Management.OfflineFormConfig

Public Class AlvitixOfflineCancel
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWFLBlindExec, IWFLDocumentation

    ''' <summary>
    ''' Always False, so this module has no screen of its own and its work is done through the
    ''' IWFLBlindExec members.
    ''' </summary>
    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Accepts any activity id without checking it; the cancellation itself is in ExecMethod.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute

        Return True
    End Function

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            ' Fixed identifier for this module type, distinct from the one returned by the offline
            ' form creation module.
            Return "A7933258-C5B6-4172-B3D8-4F841A892A26"
        End Get
    End Property

    ''' <summary>
    ''' Any exception from the delete is swallowed and turned into False, so callers only learn
    ''' whether it succeeded.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Try
            WMOFC.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serializes the stored configuration object to JSON in the same shape that GravaConfig
    ''' deserializes, so the two round-trip through NUI.
    ''' </summary>
    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return Newtonsoft.Json.JsonConvert.SerializeObject(WMOFC.GetInfo(AtividadeId))
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    ''' <summary>
    ''' FormId is not taken from the JSON. It is rebuilt from FormGuid, and a GUID with no matching
    ''' form gives FormId 0.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim NewInfo As NUI
        NewInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NUI)(configuracao)
        NewInfo.ActivityId = atividadeId
        ' Translates the entry point id through the import's activity mapping, so it refers to an
        ' activity in the importing process.
        NewInfo.EntryPointId = DrataVia.WFWorkflow.Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Atividade, NewInfo.EntryPointId)

        Dim MobileForm As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfobyGuid(NewInfo.FormGuid)

        If MobileForm IsNot Nothing Then
            NewInfo.FormId = MobileForm.Id
        Else
            NewInfo.FormId = 0
        End If

        ' With updateValue the old configuration is removed first, so Create replaces it. Without
        ' it, Create runs with no prior delete.
        If updateValue Then
            WMOFC.Delete(atividadeId)
        End If

        WMOFC.Create(NewInfo)

    End Sub

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
    End Sub

    ''' <summary>
    ''' Reads the configuration, then the form by its FormId, and puts the form title into the
    ''' "docoffcancelled" glossary text.
    ''' </summary>
    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Dim MobileConfig As NUI = WMOFC.GetInfo(itemId)
        Dim MobileForm As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfo(MobileConfig.FormId)
        Return String.Format(Management.MngGlossary.GetText("docoffcancelled"), MobileForm.Title)
    End Function

    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Dim MobileConfig As NUI = WMOFC.GetInfo(itemId)
        Dim MobileForm As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfo(MobileConfig.FormId)
        ' Returns a single entry built from the "docoffcancel" glossary text, filled with the form
        ' title and form id.
        Return New List(Of String) From {String.Format(Management.MngGlossary.GetText("docoffcancel"), MobileForm.Title, MobileForm.Id)}
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Throw New NotImplementedException()
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Writes only when an HTTP context exists, so it does nothing when the activity runs outside a
    ''' web request.
    ''' </summary>
    Private Sub WriteTrace(ByVal Message As String)
        If (Not System.Web.HttpContext.Current Is Nothing) Then
            System.Web.HttpContext.Current.Trace.Write("AlvitixCancelOffline", Message)
        End If
    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec.ExecMethod
        Try
            ' The configuration is looked up by the activity id; a missing one becomes an
            ' exception so that it goes through the common logging path below.
            Dim ConfigInfo As NUI = WMOFC.GetInfo(ExecParams.ItemInfo.AtividadeId)
            If ConfigInfo Is Nothing Then Throw New Exception("Offline configuration not found!")

            ' Filters offline forms by the configured FormId and the current workflow item id. The
            ' first two arguments are left unset.
            Dim AllActivityOffline As IEnumerable(Of Objects.OfflineForm) = Management.OfflineForm.List(0, Nothing, ConfigInfo.FormId, ExecParams.ItemInfo.ItemProcesso.Item.Id)

            ' If no records match, nothing is deleted and the method still returns Executada.
            For Each Item As Objects.OfflineForm In AllActivityOffline
                Management.OfflineForm.Delete(Item.Id)
            Next

            Return Constantes.RetornoAtividade.Executada


        Catch ex As Exception
            ' Collects item name, ids and counter with the exception text into one message. It is
            ' raised as a monitoring event and also traced.
            Dim log As New Text.StringBuilder
            log.AppendLine("Alvitix Mobile Offline Form Error")
            log.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
            log.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
            log.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
            log.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
            log.AppendLine("")
            log.AppendLine(ex.ToString)
            DrataVia.Monitoring.Events.Raise(EventTypes.UnhandledException, "Alvitix Mobile Offline Cancel", log.ToString, EventCodes.WFLEconomia, Nothing)
            WriteTrace("OFFLINEFORM ERROR " & ex.ToString)
            Return Constantes.RetornoAtividade.RetornoNegativo

        End Try
    End Function

End Class
