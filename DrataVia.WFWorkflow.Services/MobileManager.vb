' Runs workflow items for a mobile REST client by driving a Manager engine and turning its events
' into a status, a message and data that the caller reads back from public properties. Each public
' method builds a new Manager, wires its ProcessamentoFinalizado and LoadControl events to this
' instance, queues an item and calls ExecWorkflow. The handlers write ReturnStatus, ReturnMessage,
' ExecIdentifier, ExecData and ChainedStepItemId. ReturnStatus starts as Error, so a run that
' raises no event to change it counts as a failure, and its message is then taken from the stored
' processing status. The constructor used decides whether ExecWorkflow runs a decision or an
' activity; CreateItem needs none of that state.
Imports Telerik.Web.UI
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Engine
Imports DrataVia.WFWorkflow.Objects.Interfaces.Configuration
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects.Exceptions
Imports DrataVia.WFWorkflow.Domain.Engine
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.WORD
Imports DrataVia.WFWorkflow.Objects.ViewModels.Itens
Imports DrataVia.Objects
Imports DrataVia.Monitoring


Public Class MobileManager


#Region "Properties"
    ''' <summary>
    ''' Step item, activity id, exits and IsDecision are set only by the constructors and read only
    ''' by ExecWorkflow, where IsDecision picks AddItem over AddActivityItem.
    ''' </summary>
    Private Property StepItemId As Integer
    Private Property IsDecision As Boolean
    Private Property ActivityId As Integer
    Private Property ActivityExits As IEnumerable(Of Integer)

    ''' <summary>
    ''' ExecIdentifier and ExecData are filled by LoadControl. CreateItem also sets ExecIdentifier
    ''' to a fixed value when a step offers several decisions.
    ''' </summary>
    Public Property ExecIdentifier As String
    Public Property ExecData As Object
    Public Property ReturnStatus As WFWorkflow.Objects.ViewModels.MobileItemExecDetail.ExecuteStatus
    Public Property ReturnMessage As String
#End Region

    ''' <summary>
    ''' Holds the first step item id listed in a successful run's ReturnParams, or 0. Only the
    ''' constructors reset it, so a reused instance keeps an earlier run's value unless a later
    ''' successful run overwrites it.
    ''' </summary>
    Friend Property ChainedStepItemId As Integer

#Region "Constructors"
    ''' <summary>
    ''' Leaves IsDecision False and the ids at 0, so ExecWorkflow on this instance would add
    ''' activity item 0 with an empty exit list. CreateItem uses none of these fields.
    ''' </summary>
    Sub New()
        ChainedStepItemId = 0
        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
    End Sub

    ''' <summary>
    ''' The decision id is stored in ActivityId. ActivityExits stays Nothing and is not read on the
    ''' decision path.
    ''' </summary>
    Sub New(stepItem As Integer, decision As Integer)
        ChainedStepItemId = 0
        Me.IsDecision = True
        Me.StepItemId = stepItem
        Me.ActivityId = decision
        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
    End Sub

    ''' <summary>
    ''' A Nothing exits sequence is allowed; ExecWorkflow replaces it with an empty list.
    ''' </summary>
    Sub New(stepItem As Integer, activiy As Integer, exits As IEnumerable(Of Integer))
        ChainedStepItemId = 0
        Me.IsDecision = False
        Me.StepItemId = stepItem
        Me.ActivityId = activiy
        Me.ActivityExits = exits
        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates an item in process NewItem.ProcId and runs it. When that run ends Ok or Pending, it
    ''' moves to the step that the start step leads to. If that step has several decisions, it
    ''' returns that step's parameters so the client can choose; with a single decision, it runs
    ''' that decision at once. Returns Nothing on an exception, and also after a cancel, because
    ''' that branch falls through to the final Return.
    ''' </summary>
    Public Function CreateItem(NewItem As ViewModels.MobileNewItemInfo) As Objects.Execucao.ItemParametro
        Try
            Dim usuario As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
            Dim Mgr As New Manager(usuario.Id, Constantes.InterfaceType.Externo)
            AddHandler Mgr.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            AddHandler Mgr.LoadControl, AddressOf LoadControl
            Mgr.CreateItem(usuario.Id, NewItem.ProcId, NewItem.LocationId, NewItem.AreaId, NewItem.Name, NewItem.Priority, NewItem.Status, NewItem.Param1, NewItem.Param2, NewItem.Param3)
            ' The item info and processing id are read before the run, because the id is needed
            ' afterwards to look up the stored status.
            Dim ItemExec As ItemParametro = Mgr.CurrentItem.ExecParams.ItemInfo
            Dim processamentoid As String = Mgr.CurrentItem.ProcessingId
            Mgr.ExecWorkflow()
            ' Still Error means no handler reported success, pending or cancel, so the stored
            ' processing status picks the message. ItemExec is still returned, so callers must
            ' check ReturnStatus.
            If Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error Then
                Dim exec As Objects.Processamento.ItemProcessamento = Mgr.GetExecItem(processamentoid)
                Select Case exec.ItemStatus
                    Case StatusProcessamento.Cancelado
                        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Cancel
                        Me.ReturnMessage = MngGlossary.GetText("cancelexec")
                    Case StatusProcessamento.Interface
                        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
                        Me.ReturnMessage = MngGlossary.GetText("errinterface")
                    Case Else
                        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
                        Me.ReturnMessage = MngGlossary.GetText("errexec")
                End Select
                Return ItemExec
            ElseIf Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Cancel Then
                Me.ReturnMessage = MngGlossary.GetText("cancelexec")
            Else
                ' Reached when the first run ended Ok or Pending. A result of 0 means the start
                ' step has no event leading to a step.
                Dim cStepInfo As Integer = GetStartStepContinueId(NewItem.ProcId)
                If cStepInfo = 0 Then Return ItemExec
                Dim cDecision As IEnumerable(Of Objects.Decisao) = Processo.Configuration.Decisao.List(cStepInfo)
                ' With no step item at the continuation step, cItem is Nothing, and the
                ' single-decision branch then throws on cItem.Id into the catch.
                Dim cItem As Objects.EtapaItem = ItemProcesso.EtapaItem.List(ItemExec.ItemProcesso.Id, cStepInfo, False, 0, Nothing).FirstOrDefault
                ' With more than one decision the client must choose, so no second run happens.
                ' The fixed ExecIdentifier marks this case for the caller.
                If cDecision.Count > 1 Then
                    Dim cStep As Objects.EtapaProcesso = Processo.Configuration.Etapa.GetInfo(cStepInfo)
                    Dim exec As ItemParametro = New ItemParametro(ItemExec.ItemProcesso, cItem, ItemExec.Processo, cStep)
                    Me.ExecIdentifier = "b4aa1704-c8b5-46ae-8e70-ce00253ee023"
                    Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Ok
                    Return exec
                Else
                    ' A fresh Manager with its own handlers runs the single decision. The status
                    ' is reset to Error first so that only its events decide the result.
                    Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
                    Mgr = New Manager(usuario.Id, Constantes.InterfaceType.Externo)
                    AddHandler Mgr.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
                    AddHandler Mgr.LoadControl, AddressOf LoadControl
                    ' Runs decision 0 of the step. With no decisions, the index throws and the
                    ' catch returns Nothing.
                    Mgr.AddItem(cItem.Id, cDecision(0).Id)
                    ' ItemExec is replaced with the second run's item info, which is what the
                    ' caller receives.
                    ItemExec = Mgr.CurrentItem.ExecParams.ItemInfo
                    Mgr.ExecWorkflow()
                    Return ItemExec
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged as events and not rethrown, so the caller sees Nothing and an
            ' Error status.
            Events.Raise(EventTypes.Exception, "Mobile Exec", ex.ToString, EventCodes.MobileException, Nothing)
            Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the id of the step reached from the process's start step through an event, or 0.
    ''' Results are cached per process under a key such as "ALVITIX.MOBILE.DIRECTSTEPSTART.12".
    ''' </summary>
    Private Function GetStartStepContinueId(processId As Integer) As Integer
        ' cStepInfo stays 0 on each early return, so the Finally block caches 0 for those cases
        ' too.
        Dim cacheKey As String = String.Format("ALVITIX.MOBILE.DIRECTSTEPSTART.{0}", processId)
        Dim cStepInfo As Integer = 0
        Dim failed As Boolean = False
        If CacheManagement.GetFromCache(cacheKey) IsNot Nothing Then
            Return CInt(CacheManagement.GetFromCache(cacheKey))
        End If
        Try
            Dim cProc As Objects.Processo = Processo.GetInfo(processId)
            ' Lists the events leaving the process's start step (EtaInicial); only those whose
            ' successor is a step are used.
            Dim cEvent As IEnumerable(Of Objects.Evento) = Processo.Configuration.Evento.List(processId, cProc.EtaInicial, ComponenteProcesso.Etapa, 0, ComponenteProcesso.Nenhum)
            If cEvent Is Nothing Then Return 0
            If Not cEvent.Any Then Return 0
            If Not cEvent.Where(Function(e) e.SucessorTipo = ComponenteProcesso.Etapa).Select(Function(e) e).Any Then Return 0
            ' When several events lead to steps, the first in list order wins. For example, events
            ' to a decision and then to step 12 give 12.
            cStepInfo = cEvent.FirstOrDefault(Function(e) e.SucessorTipo = ComponenteProcesso.Etapa).SucessorId
            Return cStepInfo
        Catch
            failed = True
            Throw
        Finally
            ' This runs on every exit, including early returns; nothing is cached after an
            ' exception. A 0 result is cached as well, and later calls for the process skip the lookup.
            If Not failed Then CacheManagement.SaveToCache(cacheKey, cStepInfo)
        End Try
    End Function

    ''' <summary>
    ''' Runs the decision or activity given to the constructor on a new Manager and returns the item
    ''' info read before the run. Unlike CreateItem, it returns ItemExec after a cancel too, and it
    ''' never continues on to a next step.
    ''' </summary>
    Public Function ExecWorkflow() As Objects.Execucao.ItemParametro
        Try
            Dim usuario As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
            Dim mgr As New Manager(usuario.Id, Constantes.InterfaceType.Externo)
            AddHandler mgr.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            AddHandler mgr.LoadControl, AddressOf LoadControl
            If IsDecision Then
                ' ActivityId carries the decision id here.
                mgr.AddItem(Me.StepItemId, Me.ActivityId)
            Else
                Dim cExits As New List(Of Integer)
                If Me.ActivityExits IsNot Nothing Then
                    cExits = Me.ActivityExits.ToList
                End If
                mgr.AddActivityItem(Me.StepItemId, Me.ActivityId, cExits)
            End If
            Dim ItemExec As ItemParametro = mgr.CurrentItem.ExecParams.ItemInfo
            Dim processamentoid As String = mgr.CurrentItem.ProcessingId
            mgr.ExecWorkflow()
            ' Same fallback as in CreateItem: the stored processing status chooses Cancel or Error
            ' and the glossary message.
            If Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error Then
                Dim exec As Objects.Processamento.ItemProcessamento = mgr.GetExecItem(processamentoid)
                Select Case exec.ItemStatus
                    Case StatusProcessamento.Cancelado
                        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Cancel
                        Me.ReturnMessage = MngGlossary.GetText("cancelexec")
                    Case StatusProcessamento.Interface
                        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
                        Me.ReturnMessage = MngGlossary.GetText("errinterface")
                    Case Else
                        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
                        Me.ReturnMessage = MngGlossary.GetText("errexec")
                End Select
            ElseIf Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Cancel Then
                Me.ReturnMessage = MngGlossary.GetText("cancelexec")
            End If
            Return ItemExec
        Catch ex As Exception
            Events.Raise(EventTypes.Exception, "Mobile Exec", ex.ToString, EventCodes.MobileException, Nothing)
            Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the engine's LoadControl event. It marks the run Ok and stores the definition
    ''' returned by the mobile module registered for controlGUID, built from the activity, workflow
    ''' item and step item ids. An unknown GUID throws out of the handler to the code that raised
    ''' the event. itemInfo is read but never changed.
    ''' </summary>
    Private Sub LoadControl(ByVal controlGUID As String, activityId As Integer, ByRef itemInfo As ItemParametro)
        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Ok

        Me.ExecIdentifier = controlGUID

        Dim mobileModule As IWFLMobile = Domain.Engine.ModuleManager.GetMobileInterface(controlGUID)
        If mobileModule Is Nothing Then Throw New Exception(String.Format("Mobile definitions for control {0} not found!", controlGUID))
        Dim execInfo As MobileExecInfo = New MobileExecInfo
        execInfo.ActivityId = activityId
        execInfo.ExecIdentifier = controlGUID
        ' itemInfo must have ItemProcesso.Item and EtapaItem set, or these reads throw.
        execInfo.ItemWorkflowId = itemInfo.ItemProcesso.Item.Id
        execInfo.StepItemId = itemInfo.EtapaItem.Id
        Me.ExecData = mobileModule.GetDefinition(execInfo)
    End Sub

    ''' <summary>
    ''' Handles the engine's ProcessamentoFinalizado event. The message is deserialized into a
    ''' RetornoProcessamento that must hold exactly one item, and that item's StatusRetorno maps to
    ''' ReturnStatus. The parameter hides the ReturnMessage property, so a bare ReturnMessage below
    ''' is the raw serialized message, and only Me.ReturnMessage sets the property.
    ''' </summary>
    Private Sub ManagerProcessamentoFinalizado(ByVal ReturnMessage As String)

        Dim ReturnList As RetornoProcessamento = Library.Objects.GetObjectFromString(GetType(RetornoProcessamento), ReturnMessage)
        If Not ReturnList.Items.Any Then
            Events.Raise(EventTypes.Exception,
                          "Mobile Exec",
                          "No items returned from Lorvavex Exec Manager after finishing execution.",
                          EventCodes.MobileException,
                          Nothing)
            Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
            Return
        End If

        If ReturnList.Items.Count > 1 Then
            Events.Raise(EventTypes.Exception,
                          "Mobile Exec",
                          "Multiple items returned from Lorvavex Exec Manager after finishing execution.",
                          EventCodes.MobileException,
                          Nothing)
            Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
            Return
        End If

        Select Case ReturnList.Items(0).StatusRetorno
            Case StatusProcessamento.Concluido, StatusProcessamento.RedirectChain

                Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Ok

                ' ReturnParams is split on '|' and the first non-blank part becomes
                ' ChainedStepItemId. For example, "|57|60" gives 57, while Nothing or "" gives 0.
                ' A non-numeric part makes CInt throw.
                Dim ids As String() = If(ReturnList.Items(0).ReturnParams, "").Split("|"c)
                Me.ChainedStepItemId = ids.Where(Function(id) Not String.IsNullOrWhiteSpace(id)).Select(Function(id) CInt(id)).FirstOrDefault
                Return
            Case StatusProcessamento.Pendente
                Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Pending
                Return
            Case StatusProcessamento.Cancelado
                Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Cancel
                Return
            Case StatusProcessamento.Interface
                ' This is the only case in the handler that sets a message; the others leave
                ' ReturnMessage unchanged.
                Me.ReturnMessage = MngGlossary.GetText("errinterface")
                Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
                Events.Raise(EventTypes.Alerta,
                              "Mobile Exec",
                              String.Format("Interface Error - Module not supported in the REST API: {0}", ReturnMessage),
                              EventCodes.MobileSupported,
                              Nothing)
                Return
            ' Any other status leaves the Select and falls through to the Error result and
            ' exception event below.
            Case Else

        End Select
        Me.ReturnStatus = ViewModels.MobileItemExecDetail.ExecuteStatus.Error
        Events.Raise(EventTypes.Exception,
                      "Mobile Exec",
                      String.Format("Unexpected result for REST API: {0}", ReturnMessage),
                      EventCodes.MobileSupported,
                      Nothing)
    End Sub


#End Region


End Class
