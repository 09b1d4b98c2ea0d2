' Plugs a form-filling step into the workflow engine as a module that can run immediately, blind
' or on a schedule. All three run paths end in UpdateFormFields: Initialize and the blind
' ExecMethod build the exec params at once, while PrepareExec serializes them with the item's ids
' into JSON that the scheduled ExecMethod later reads back. Inside a web request the fill runs
' in-process through FormFillerService. Without one, the item ids are posted to the site's
' FormFillerService page, which needs the WFFramework.SiteURL setting. GravaConfig and
' RecuperaConfig move the activity's form alias in and out of a serialized confFormularioWorkFlow
' string.
Imports System.Web
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Management
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow

Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports System.Net.Http.Headers

Public Class FormFiller1
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWMessage, IWFLDocumentation, IWFLDueExec, IWFLBlindExec

    ''' <summary>
    ''' Returned as ModuleGuid, the identity this module reports through IWFLModule.
    ''' </summary>
    Friend Const FormModuleGUID As String = "CCD110AE-A4B9-4974-B4EC-F446A296BE28"

    Public ReadOnly Property IsInteractive() As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements IWFLModule.ModuleGuid
        Get
            Return FormModuleGUID
        End Get
    End Property

    Public ReadOnly Property MessageConfigurationControl() As String Implements IWMessage.MessageConfigurationControl
        Get
            Return "SelbeRaMSG.ascx"
        End Get
    End Property

    Public ReadOnly Property MessagePresentationControl() As String Implements IWMessage.MessagePresentationControl
        Get
            Return "SelbeRaMSG.ascx"
        End Get
    End Property

    Public Event ReturnItem(ByVal ReturnStatus As RetornoAtividade, ByVal EtapaItemIds As List(Of Integer)) Implements IWFLModule.ReturnItem

    Public Sub GravaConfig(importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements IWFLModule.GravaConfig
        ' An empty or Nothing configuration string, or one that deserializes to Nothing, leaves
        ' the activity unchanged.
        If (Not configuracao Is Nothing AndAlso Not String.IsNullOrEmpty(configuracao)) Then
            Dim _confFormWorkFlow As confFormularioWorkFlow = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(confFormularioWorkFlow), configuracao), confFormularioWorkFlow)
            If (Not _confFormWorkFlow Is Nothing) Then
                Dim errMessage As String = String.Empty
                Try
                    ' The form is looked up by the alias carried in the string, which is the
                    ' Apelido that RecuperaConfig writes.
                    Dim _confform As confFormulario = New DLFormulario().GetInfo_Apelido(_confFormWorkFlow.Apelido, DataTools.CurrentUserId())
                    ' CONFIGURAÇÃO DA ATIVIDADE
                    Dim atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
                    Dim Configs As List(Of String)
                    Configs = atividade.ListConfigs
                    For Each chave As String In Configs
                        ' The form id is written only when the activity already lists a "formid"
                        ' key, so a configuration without that key gets no form id here.
                        If (chave.Equals("formid")) Then
                            atividade.GravaConfiguracao("formid", _confform.Id)
                        End If
                        ' Every listed key, formid included, is then written again with the value
                        ' read back from the activity, before Update saves the whole activity.
                        atividade.GravaConfiguracao(chave, atividade.LeConfiguracao(Of String)(chave, String.Empty))
                    Next
                    DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atividade)
                Catch ex As Exception
                    errMessage = ex.Message
                End Try
                ' Any failure in lookup or saving is rethrown here as a new Exception that carries
                ' only the original message.
                If (Not String.IsNullOrWhiteSpace(errMessage)) Then
                    Throw New Exception(errMessage)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The alias comes from the activity's AliasAnexo, which gives the string shape that
    ''' GravaConfig reads.
    ''' </summary>
    Public Function RecuperaConfig(atividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Dim atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        Dim _confFormWorkFlow = New SelbeRa.Structs.confFormularioWorkFlow()
        _confFormWorkFlow.Apelido = atividade.AliasAnexo
        _confFormWorkFlow.AtividadeId = atividadeId
        Return DrataVia.Library.Objects.ConvertObjectToString(_confFormWorkFlow)
    End Function

    ''' <summary>
    ''' There are no related items, and DeleteItem and BlindExecute report success without doing
    ''' anything.
    ''' </summary>
    Public Function RelatedItems(ByVal atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return True
    End Function

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
        Return True
    End Function

    ''' <summary>
    ''' The four documentation calls delegate to Tools with the fixed key "formfiller".
    ''' </summary>
    Public Function GetDescription(itemId As Integer) As String Implements IWFLDocumentation.GetDescription
        Return Tools.GetDescription(itemId, "formfiller")
    End Function

    Public Function GetExternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies
        Return Tools.GetExternalDependencies(itemId, "formfiller")
    End Function

    Public Function GetComments(itemId As Integer) As String Implements IWFLDocumentation.GetComments
        Return Tools.GetComments(itemId, "formfiller")
    End Function

    Public Function GetInternalDependencies(itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies
        Return Tools.GetInternalDependencies(itemId, "formfiller")
    End Function

    ''' <summary>
    ''' Exec params are computed now, at scheduling time. Only the ids of itemParams travel in the
    ''' JSON, through SerialItemParametro.
    ''' </summary>
    Public Function PrepareExec(ByRef itemParams As ItemParametro) As String Implements IWFLDueExec.PrepareExec

        Dim execParams = Tools.GetExecParams(Me, itemParams, True)

        Return JsonConvert.SerializeObject(New ScheduledFormFill(execParams, itemParams))
    End Function


    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

        UpdateFormFields(Tools.GetExecParams(Me, Item, True), Item)

        ' This is raised only after the fields are updated, with status 0 and no step item ids. If
        ' UpdateFormFields throws, the exception propagates and the event is not raised.
        RaiseEvent ReturnItem(0, New List(Of Integer))

    End Sub

    ''' <summary>
    ''' Unlike Initialize, errors are caught here, logged as an error event and reported as
    ''' RetornoAtividade.Erro instead of being thrown.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        Try
            UpdateFormFields(Tools.GetExecParams(Me, ExecParams.ItemInfo, True), ExecParams.ItemInfo)
            Return RetornoAtividade.Sucesso
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.ErrorEvent,
                                                                  "FormFiller Exec",
                                                                  ex.ToString, EventCodes.BuildProcData, Nothing)
            Return RetornoAtividade.Erro
        End Try

    End Function

    ''' <summary>
    ''' Reads the JSON written by PrepareExec, so the exec params used are the ones captured at
    ''' scheduling, not recomputed. Exceptions are not caught here.
    ''' </summary>
    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod

        Dim scheduledExec = JsonConvert.DeserializeObject(Of ScheduledFormFill)(executeParams)

        UpdateFormFields(scheduledExec.FormExec, scheduledExec.Item)

    End Sub

#Region "Privates"
    ''' <summary>
    ''' Reduces the item to its three ids so that both run paths share one overload.
    ''' </summary>
    Private Sub UpdateFormFields(ByVal exParams As FormExecParams, ByVal itemParams As ItemParametro)
        UpdateFormFields(exParams, New SerialItemParametro(itemParams))
    End Sub

    Private Sub UpdateFormFields(ByVal exParams As FormExecParams, ByVal itemParams As SerialItemParametro)

        ' With a current HTTP context the fill runs in-process, and itemParams is not used.
        If (HttpContext.Current IsNot Nothing) Then
            FormFillerService.UpdateFormFields(exParams, Me)
            Return
        End If

        ' With no HTTP context, the work is handed to the web site over HTTP.
        Dim serviceUrl = Settings.GetSetting(Of String)("WFFramework.SiteURL", Nothing)

        If (Not String.IsNullOrWhiteSpace(serviceUrl)) Then
            ' Only the three ids of itemParams form the request body. exParams is not sent.
            Dim jsonExec = JsonConvert.SerializeObject(itemParams)

            Dim baseUrl As New Uri(serviceUrl)
            Dim serviceUri As New Uri(baseUrl, "/WFContent/Modules/WFWorkflow/Modules/FormFillerService.aspx")

            Dim serviceClient As New HttpClient()

            ' The first client is disposed and replaced by one whose handler offers the process's
            ' default network credentials when the server asks for authentication.
            If CredentialCache.DefaultCredentials IsNot Nothing Then
                Dim serviceHandler As New HttpClientHandler
                serviceHandler.Credentials = CredentialCache.DefaultCredentials

                serviceClient.Dispose()
                serviceClient = New HttpClient(serviceHandler)
            End If

            Try
                Using requestMessage As New HttpRequestMessage()
                    requestMessage.Content = New StringContent(jsonExec, System.Text.Encoding.UTF8, "application/json")
                    requestMessage.Method = HttpMethod.Post
                    requestMessage.RequestUri = serviceUri

                    ' Result blocks the calling thread until the response arrives.
                    Using executeResult As HttpResponseMessage = serviceClient.SendAsync(requestMessage).Result

                        ' Any non-success status becomes an ApplicationException that names the
                        ' status and the URL. The Finally block still disposes the client.
                        If Not executeResult.IsSuccessStatusCode Then
                            Throw New ApplicationException(String.Format("Falha ao executar FormFiller via serviço. Status: {0}, url: {1}", executeResult.StatusCode, serviceUri.ToString))
                        End If
                    End Using
                End Using
            Finally
                serviceClient.Dispose()
            End Try
        Else
            Throw New ApplicationException("Falha ao executar FormFiller via serviço. É necessário definir a chave 'WFFramework.SiteURL' no arquivo de configuração do serviço.")
        End If

    End Sub
#End Region

    ''' <summary>
    ''' This is the payload of PrepareExec. The JsonProperty attributes mark both read-only fields
    ''' for the JSON that is written and later read back.
    ''' </summary>
    <Serializable()> Private Structure ScheduledFormFill

        Public Sub New(ByVal frm As FormExecParams, ByVal itemParam As ItemParametro)
            Me.FormExec = frm
            Me.Item = New SerialItemParametro(itemParam)
        End Sub

        <JsonProperty()> Public ReadOnly FormExec As FormExecParams
        <JsonProperty()> Public ReadOnly Item As SerialItemParametro
    End Structure

    ''' <summary>
    ''' Holds just the ids needed to rebuild an ItemParametro, so that it can travel as JSON.
    ''' </summary>
    <Serializable()> Friend Class SerialItemParametro

        ''' <summary>
        ''' Parameterless constructor for deserializers that create the object before setting its
        ''' properties.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal original As ItemParametro)
            Me.ItemProcessoId = original.ItemProcesso.Id
            Me.EtapaItemId = original.EtapaItem.Id
            Me.AtividadeId = original.AtividadeId
        End Sub

        Public Property ItemProcessoId As Integer
        Public Property EtapaItemId As Integer
        Public Property AtividadeId As Integer

        ''' <summary>
        ''' Looks up the item, its step item, its process and its stage by id to build a full
        ''' ItemParametro.
        ''' </summary>
        Public Function GetItemParametro() As ItemParametro
            Dim item As IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(Me.ItemProcessoId)
            Dim eiFull As EtapaItem = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(Me.EtapaItemId, Nothing)
            Dim prc As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(item.ProcessoId)
            Dim eta As EtapaProcesso = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(eiFull.EtapaId)

            Dim e As New ItemParametro(item, eiFull, prc, eta)
            e.AtividadeId = Me.AtividadeId
            ' Subprocess info is loaded only for a step item whose SubProcessId is above 0.
            If (eiFull.SubProcessId > 0) Then
                e.SubProcessInfo = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetInfo(eiFull.SubProcessId)
            End If

            Return e
        End Function

    End Class

End Class
