' Implements a non-interactive workflow activity that publishes a form for offline execution by a
' set of users. Configuration handling matches the cancel module: GravaConfig stores the
' per-activity configuration and RecuperaConfig and DeleteItem read and remove it. When the
' activity runs, ExecMethod loads the configuration and builds the form definition. It then links
' an optional predecessor record and stores an offline form record. Next it saves an execution
' context serialized as camel-case JSON into that record. Finally it assigns one user row per
' resolved user id. Errors are logged and turned into a negative activity result.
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

Public Class AlvitixOfflineForm
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWFLBlindExec, IWFLDocumentation

    ''' <summary>
    ''' Always False; execution happens through ExecMethod rather than a user screen.
    ''' </summary>
    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True for every activity id; it performs no work of its own.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute

        Return True
    End Function

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return "B73CA527-D874-422C-B021-AD332D1C5D1E"
        End Get
    End Property

    ''' <summary>
    ''' Exceptions are caught and reported as False.
    ''' </summary>
    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Try
            WMOFC.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Return Newtonsoft.Json.JsonConvert.SerializeObject(WMOFC.GetInfo(AtividadeId))
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    ''' <summary>
    ''' Same import path as the cancel module: the entry point is remapped and FormId is resolved
    ''' from FormGuid, falling back to 0. With updateValue the existing configuration is deleted
    ''' before Create.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim NewInfo As NUI
        NewInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NUI)(configuracao)
        NewInfo.ActivityId = atividadeId
        NewInfo.EntryPointId = DrataVia.WFWorkflow.Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.Atividade, NewInfo.EntryPointId)

        Dim MobileForm As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfobyGuid(NewInfo.FormGuid)

        If MobileForm IsNot Nothing Then
            NewInfo.FormId = MobileForm.Id
        Else
            NewInfo.FormId = 0
        End If

        If updateValue Then
            WMOFC.Delete(atividadeId)
        End If

        WMOFC.Create(NewInfo)

    End Sub

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize
    End Sub

    ''' <summary>
    ''' Uses the "docoffcreated" glossary text, filled with the title of the form the configuration
    ''' points to.
    ''' </summary>
    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Dim MobileConfig As NUI = WMOFC.GetInfo(itemId)
        Dim MobileForm As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfo(MobileConfig.FormId)
        Return String.Format(Management.MngGlossary.GetText("docoffcreated"), MobileForm.Title)
    End Function

    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Dim MobileConfig As NUI = WMOFC.GetInfo(itemId)
        Dim MobileForm As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfo(MobileConfig.FormId)
        ' Single entry from the "docoff" glossary text, filled with the form title and the form
        ' id.
        Return New List(Of String) From {String.Format(Management.MngGlossary.GetText("docoff"), MobileForm.Title, MobileForm.Id)}
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Throw New NotImplementedException()
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Traces under the "AlvitixOffline" category, and only when an HTTP context is present.
    ''' </summary>
    Private Sub WriteTrace(ByVal Message As String)
        If (Not System.Web.HttpContext.Current Is Nothing) Then
            System.Web.HttpContext.Current.Trace.Write("AlvitixOffline", Message)
        End If
    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec.ExecMethod
        Try
            Dim ConfigInfo As NUI = WMOFC.GetInfo(ExecParams.ItemInfo.AtividadeId)

            If ConfigInfo Is Nothing Then Throw New Exception("Offline configuration not found!")

            WriteTrace("ConfigInfo : " & ExecParams.ItemInfo.AtividadeId & " Users : " & ConfigInfo.UsersList & "Access : " & ConfigInfo.AccessList & "Form : " & ConfigInfo.FormAlias)

            Dim NewForm As Alvitix.Services.ApiFormDefinition
            ' The form definition is built from the configured GUID and mapped data sources plus
            ' the item, step, item-process and process ids. It becomes ExecData of the execution
            ' context below.
            NewForm = Services.LorvavexForm.GetFormDefinition(ExecParams.ItemInfo.AtividadeId, ConfigInfo.FormGuid, ConfigInfo.MappedDataSources, ExecParams.ItemInfo.ItemProcesso.Item.Id, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.ItemInfo.Processo.Id, False)

            Dim [OF] As New Objects.OfflineForm
            ' Stays 0 when there is no predecessor or none was found. That value is then written
            ' as the context's Dependency.
            Dim PredecessorId As Integer = 0

            ' A non-zero Predecessor is used as a form id. The first offline form for that form on
            ' the same workflow item supplies the dependency id.
            If ConfigInfo.Predecessor <> 0 Then
                Dim PredecessorInfo As Objects.OfflineForm = Management.OfflineForm.List(0, Nothing, ConfigInfo.Predecessor, ExecParams.ItemInfo.ItemProcesso.Item.Id).FirstOrDefault
                If PredecessorInfo IsNot Nothing Then
                    PredecessorId = PredecessorInfo.Id
                End If
            End If

            [OF].ActivityId = ExecParams.ItemInfo.AtividadeId
            [OF].FormAlias = ConfigInfo.FormAlias
            [OF].FormId = ConfigInfo.FormId
            [OF].ItemWorkflowId = ExecParams.ItemInfo.ItemProcesso.Item.Id
            ' Left empty here because the real configuration needs [OF].Id, which is only known
            ' after Create.
            [OF].Configuration = String.Empty
            [OF].Title = ConfigInfo.FormTitle
            [OF].ProcessId = ExecParams.ItemInfo.Processo.Id
            [OF].ItemProcessId = ExecParams.ItemInfo.ItemProcesso.Id

            ' When the configuration has no title, one is composed from the item name and the form
            ' title. For example, item "Order 17" and form "Inspection" give "Order 17
            ' [Inspection]".
            If String.IsNullOrWhiteSpace([OF].Title) Then
                Dim FormInfo As Alvitix.Objects.Form = Alvitix.Services.Management.FormInfo.GetInfobyGuid(ConfigInfo.FormGuid)
                [OF].Title = $"{ExecParams.ItemInfo.ItemProcesso.Item.Nome} [{FormInfo.Title}]"
            End If

            ' Resolves dynamic fields in the configured user list against the current item.
            ' GetAllUserIds then turns the result into numeric ids.
            Dim AllUsers As String = Tools.TrataCamposDinamicos(ConfigInfo.UsersList, ExecParams.ItemInfo)

            WriteTrace("PROCESSED USERS INFO  : " & ConfigInfo.UsersList & "/" & AllUsers)

            Dim UsersArray As List(Of Integer) = Tools.GetAllUserIds(AllUsers)

            ' This check runs before the offline form record is created, so this throw
            ' ends in RetornoNegativo without leaving a record behind.
            If UsersArray Is Nothing OrElse UsersArray.Count = 0 Then
                Throw New Exception($"Cannot find users to execute the form {ConfigInfo.UsersList}[{ExecParams.ItemInfo.AtividadeId}]!")
            End If

            ' After Create, [OF].Id is read for the exec URL and DependencyId, so the execution
            ' context can only be built after this call.
            Management.OfflineForm.Create([OF])

            Dim DefItem As New LorvavexItemsController.ExecutionContext
            DefItem.Id = ExecParams.ItemInfo.ItemProcesso.Item.Id
            ' Unlike [OF].Title, the context name resolves dynamic fields in FormTitle and has no
            ' fallback for an empty title.
            DefItem.Name = Tools.TrataCamposDinamicos(ConfigInfo.FormTitle, ExecParams.ItemInfo)
            DefItem.Status = ExecParams.ItemInfo.ItemProcesso.Item.Status
            ' The exec endpoint is specific to this offline form record, e.g.
            ' alvitix/forms/offline/42/exec/ for Id 42.
            DefItem.ExecUrl = DrataVia.Api.ZallavanAppLoader.ApiUrl($"alvitix/forms/offline/{[OF].Id}/exec/")
            DefItem.ActivityId = ExecParams.ItemInfo.AtividadeId
            DefItem.ExecMessage = String.Empty
            ' Fixed GUID string written as the execution type of every context this module
            ' creates.
            DefItem.ExecType = "1b34d0fa-d951-425a-97f7-7f1c6652794d"
            DefItem.ExecStatus = LorvavexItemsController.ExecutionStatus.Unblocked
            DefItem.ExecData = NewForm
            DefItem.DependencyId = [OF].Id
            DefItem.Dependency = PredecessorId

            Dim JsonprovideS As New Newtonsoft.Json.JsonSerializerSettings
            ' The camel-case resolver makes the stored JSON use names such as execUrl and
            ' dependencyId instead of ExecUrl and DependencyId.
            JsonprovideS.ContractResolver = New Newtonsoft.Json.Serialization.CamelCasePropertyNamesContractResolver

            [OF].Configuration = Newtonsoft.Json.JsonConvert.SerializeObject(DefItem, JsonprovideS)

            ' Writes the serialized context into the record created above, replacing the empty
            ' Configuration.
            Management.OfflineForm.Update([OF])

            ' Creates one OfflineFormUser row per resolved id and skips ids equal to 0. A repeated
            ' id gets a row each time it appears.
            For i As Integer = 0 To UsersArray.Count - 1
                If UsersArray(i) = 0 Then Continue For
                Dim OFU As New Objects.OfflineFormUser
                OFU.OfflineFormId = [OF].Id
                OFU.UserId = UsersArray(i)
                Management.OfflineFormUser.Create(OFU)
            Next

            WriteTrace("OFFLINEFORM OK")
            Return Constantes.RetornoAtividade.Executada

        Catch ex As Exception
            ' Any exception raised after Create reaches this block with the offline form record
            ' already stored; this block does not remove it.
            Dim log As New Text.StringBuilder
            log.AppendLine("Alvitix Mobile Offline Form Error")
            log.AppendFormat("ItemName : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Nome)
            log.AppendFormat("ItemWorkflowID : {0} ", ExecParams.ItemInfo.ItemProcesso.Item.Id)
            log.AppendFormat("ItemProcessoID : {0} ", ExecParams.ItemInfo.ItemProcesso.Id)
            log.AppendFormat("CounterID : {0} ", ExecParams.ItemInfo.ItemProcesso.CounterId)
            log.AppendLine("")
            log.AppendLine(ex.ToString)
            DrataVia.Monitoring.Events.Raise(EventTypes.UnhandledException, "Alvitix Mobile Offline Create", log.ToString, EventCodes.WFLEconomia, Nothing)
            WriteTrace("OFFLINEFORM ERROR " & ex.ToString)
            Return Constantes.RetornoAtividade.RetornoNegativo

        End Try
    End Function

End Class
