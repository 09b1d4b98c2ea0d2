Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module Node

    ''' <summary>
    ''' These values must stay uppercase because callers uppercase the incoming GUID before
    ''' comparing.
    ''' </summary>
    Friend Class ClassIds
        Friend Shared ReadOnly Property InicioSubprocesso As String = "E673CA71-CA02-48F4-9FAF-701B880E39E2"
        Public Shared ReadOnly Property Inicio As String = "36D24F1D-15DE-47F8-9300-F85057D28737"
        Public Shared ReadOnly Property PontoSemVolta As String = "1FB51CBA-5CEF-4264-85B8-8E34107C3D79"
        Public Shared ReadOnly Property Fim As String = "EA6FDB27-E80F-47B0-BE22-C9D8036D8764"
        Public Shared ReadOnly Property Etapa As String = "CA4F303D-F89E-4B92-9D4B-D8071358C57F"
        Public Shared ReadOnly Property Decisao As String = "BBBC9B8A-85BE-4046-AF9B-E5FEAE6912C3"
        Public Shared ReadOnly Property Observador As String = "47795C45-C5ED-4085-84F7-C455B8E3939D"
        Public Shared ReadOnly Property FiltroOrigem As String = "9F766967-CA15-42D6-8A42-6BE0C89B301F"
        Public Shared ReadOnly Property PontoEntrada As String = "3CBDA469-9A77-4C8E-AB36-C594AC38CD07"
        Public Shared ReadOnly Property AtalhoOrigem As String = "770201C8-9E53-43DC-815D-FD1488B80075"
        Public Shared ReadOnly Property AtalhoDestino As String = "37B6BBD5-491B-4BC1-9A8B-E8769A62BFDA"
        Public Shared ReadOnly Property Condensador As String = "EC6B2D08-54BC-40D2-B0F8-97151EF8B3CE"
        Public Shared ReadOnly Property Distribuidor As String = "F8D5E138-6D74-4E51-968C-E5C596EB3690"
        Public Shared ReadOnly Property Comentarios As String = "E5295ABD-EAD3-4DAA-AF1D-E5A564FE04A9"
        Public Shared ReadOnly Property ModulosBasicos As String = "3CFC8AF3-C07E-4F14-B398-4A8917D97C92"
        Public Shared ReadOnly Property CancelaItem As String = "44BE0CE3-FBB1-4744-8AD4-279B0A0A68B2"
        Public Shared ReadOnly Property PontodeParada As String = "6EF3ECBC-8CE5-4674-8F56-8B18EED7E8F1"

        ''' <summary>
        ''' rotina que recupera um valor de enumeraçao do componente do fluxo de trabalho em funcao de seu ClassId
        ''' </summary>
        ''' <param name="ItemGuid">codigo guid da atividade</param>
        Public Shared Function RecuperaTipo(ByVal ItemGuid As String) As Constantes.ComponenteProcesso
            ' ItemGuid must not be Nothing. Any GUID not listed here, including the comment,
            ' basic-module and subprocess-start GUIDs, is treated as an activity.
            Select Case ItemGuid.ToUpper
                Case Condensador
                    Return Constantes.ComponenteProcesso.CondensadorC
                Case Decisao
                    Return Constantes.ComponenteProcesso.Decisao
                Case Distribuidor
                    Return Constantes.ComponenteProcesso.Distribuidor
                Case Etapa
                    Return Constantes.ComponenteProcesso.Etapa
                Case FiltroOrigem
                    Return Constantes.ComponenteProcesso.FiltroOrigem
                Case Fim
                    Return Constantes.ComponenteProcesso.Fim
                Case Inicio
                    Return Constantes.ComponenteProcesso.Inicio
                Case Observador
                    Return Constantes.ComponenteProcesso.Observador
                Case PontoEntrada
                    Return Constantes.ComponenteProcesso.PontoDeEntrada
                Case PontoSemVolta
                    Return Constantes.ComponenteProcesso.PontoSemVolta
                Case CancelaItem
                    Return Constantes.ComponenteProcesso.CancelaItem
                ' Both shortcut directions map to the same type, so RecuperaClassId cannot map
                ' Atalho back and returns "" for it.
                Case AtalhoDestino, AtalhoOrigem
                    Return Constantes.ComponenteProcesso.Atalho
                Case PontodeParada
                    Return Constantes.ComponenteProcesso.PontodeParada
                Case Else
                    Return Constantes.ComponenteProcesso.Atividade
            End Select
        End Function

        ''' <summary>
        ''' rotina que recupera o ClassId de um componente do fluxo de trabalho em funcao de seu tipo
        ''' </summary>
        ''' <param name="ItemTipo">enumerado com o tipo de componente do workflow</param>
        Public Shared Function RecuperaClassId(ByVal ItemTipo As Constantes.ComponenteProcesso) As String
            Select Case ItemTipo
                Case Constantes.ComponenteProcesso.CondensadorC
                    Return Condensador
                Case Constantes.ComponenteProcesso.Decisao
                    Return Decisao
                Case Constantes.ComponenteProcesso.Distribuidor
                    Return Distribuidor
                Case Constantes.ComponenteProcesso.Etapa
                    Return Etapa
                Case Constantes.ComponenteProcesso.FiltroOrigem
                    Return FiltroOrigem
                Case Constantes.ComponenteProcesso.Fim
                    Return Fim
                Case Constantes.ComponenteProcesso.Inicio
                    Return Inicio
                Case Constantes.ComponenteProcesso.Observador
                    Return Observador
                Case Constantes.ComponenteProcesso.PontoDeEntrada
                    Return PontoEntrada
                Case Constantes.ComponenteProcesso.PontoSemVolta
                    Return PontoSemVolta
                Case Constantes.ComponenteProcesso.CancelaItem
                    Return CancelaItem
                Case Constantes.ComponenteProcesso.PontodeParada
                    Return PontodeParada
                ' Types with no single ClassId, such as Atalho and Atividade, return an empty
                ' string.
                Case Else
                    Return ""
            End Select
        End Function

    End Class

#Region "*** GET INFORMATION METHODS ***"

    ''' <summary>
    ''' Recupera os dados de um objeto nó na base de dados
    ''' </summary>
    ''' <param name="itemId">identificador do objeto de nó na tabela associada</param>
    ''' <returns>Objeto de nó do workflow preenchido com as propriedades, ou null caso o nó não seja localizado na base de dados</returns>
    Public Function GetInfo(ByVal itemId As Integer) As Objects.Node
        Dim nodeInfo As Objects.Node = DataMapper.DBContext.GetItem(Of Objects.Node)(itemId)
        If nodeInfo IsNot Nothing then
            ' recupera os dados referentes ao elemento de fluxo de trabalho
            ReadWorkflowElementData(nodeInfo)
            ' adiciona os portos de entrada e saida do objeto de visualizacao na coleçao de portos do nó
            ListNodePorts(nodeInfo)
            ListNodeActivities(nodeinfo)
            ' Node must not be Nothing here, since this call does not check it.
            ListNodeDependencies(nodeinfo)
        End If
        Return nodeInfo
    End Function

    ''' <summary>
    ''' This returns Nothing when the port does not exist. The node comes back without ports,
    ''' activities, dependencies or refreshed title.
    ''' </summary>
    Friend Function GetByNodePort(portid As Integer) As Objects.Node
      Dim item As Objects.Node = Nothing
      Dim itemPort As NodePort = DataMapper.DBContext.GetItem(Of NodePort)(portid)
      if (itemPort IsNot Nothing) Then
        item = DataMapper.DBContext.GetItem(Of Objects.Node)(itemPort.NodeId)
      End if
      return item
    end function


  Public Function ListNodePorts(nodeId As Integer) As IEnumerable(Of NodePort)
    Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("NodeId", IListFilter.CompareType.Equal, nodeId))
    Return DataMapper.DBContext.ListItems(Of NodePort)(Nothing, filter)
  End Function

  ''' <summary>
  ''' rotina que adiciona os portos de entrada e saida do objeto de visualizacao na coleçao de portos do nó
  ''' </summary>
  ''' <param name="node">nó que recebe a coleção de portos</param>
    Private Sub ListNodePorts(ByRef node As Objects.Node)
        ' A node not yet saved (Id 0 or less) keeps the Ports it already has.
        If node IsNot Nothing AndAlso node.Id > 0 Then
            Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("NodeId", IListFilter.CompareType.Equal, node.Id))
            node.Ports = DataMapper.DBContext.ListItems(Of NodePort)(Nothing, filter)?.ToArray
        End If
    End Sub

    ''' <summary>
    ''' Rotina que inclui os dados das atividades associadas a uma etapa
    ''' </summary>
    ''' <param name="node">nó que recebe as atividades da etapa</param>
    Private Sub ListNodeActivities(ByRef node As Objects.Node)
        If node IsNot Nothing Then
            If Constantes.ClassIds.Etapa.Equals(node.ModuleGuid, StringComparison.OrdinalIgnoreCase) OrElse
          Constantes.ClassIds.Inicio.Equals(node.ModuleGuid, StringComparison.OrdinalIgnoreCase) Then
                ' Only stage and start nodes load activities, and they are keyed by the node's
                ' ActivityId.
                node.Activities = DrataVia.WFWorkflow.Domain.Prazo.List(node.ActivityId)?.ToArray
            End If
        End If
    End Sub

  ''' <summary>
  ''' Rotina que lista relacionamentos de espera entre uma determinada atividade e outra(s) do mesmo processo
  ''' </summary>
  ''' <param name="node">Objeto da atividade da qual são recuperados os relacionamentos</param>
  Private Sub ListNodeDependencies(ByRef node As Objects.Node)
    node.Dependencies = NodeDependency.List(node.Id)
  End Sub

#End Region

#Region "*** LIST METHODS ***"

    ''' <summary>
    ''' recupera as informações das atividades que compoem o fluxo de trabalho
    ''' </summary>
    ''' <param name="processId">identificador do processo</param>
    ''' <param name="useCache">se true, permite o uso de cache na leitura</param>
    ''' <param name="sinceUtc">data (em UTC) a partir de qual serão recuperados os dados</param>
    ''' <param name="loadDetails">se true, carrega os detalhes do elemento do fluxo de trabalho (atividade/fluxo/link etc...), se false, não</param>
    Public Function List(ByVal processId As Integer, ByVal useCache As Boolean, sinceUtc as DateTime?, optional loadDetails as Boolean = true) As IEnumerable(Of Objects.Node)
        ' With sinceUtc, only nodes changed at or after that moment are returned. LastChange
        ' is stored in UTC, so sinceUtc must be UTC too.
        Dim filter As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processId))
        If sinceUtc.HasValue Then
            filter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("LastChange", IListFilter.CompareType.GreaterOrEqual, sinceUtc)))
        End If
        Dim cacheRequired As CacheType = CacheType.NoCache
        If useCache Then
            cacheRequired = CacheType.AllowCache
        End If
        Dim itens = DataMapper.DBContext.ListItems(Of Objects.Node)(Nothing, filter, Nothing, 0, 0, Nothing, True, cacheRequired)
        ' A null or empty result is returned unchanged.
        If itens IsNot Nothing AndAlso itens.Any Then
            ' incluir portos de entrada e saída, resultados e textos
            If loadDetails then
                ' Each node costs several extra reads here, and ReadWorkflowElementData may
                ' also save it.
                For Each item In itens
                    ' recupera os dados referentes ao elemento de fluxo de trabalho
                    ReadWorkflowElementData(item)
                    ' adiciona os portos de entrada e saida do objeto de visualizacao na coleçao de portos do nó
                    ListNodePorts(item)
                    ListNodeActivities(item)
                    ListNodeDependencies(item)
                Next
            Else
                ' Without details, only ports are loaded, and titles are not refreshed from
                ' the linked records.
                for each item in itens
                    ListNodePorts(item)
                next
            End If
        End If
        Return itens
    End Function

    ''' <summary>
    ''' Reads always allow the cache. Start and end nodes use scope "main", and a subprocess
    ''' start uses its own Identifier by default.
    ''' </summary>
    Public Function ListScoped(ByVal processId As Integer, scope As String) As IEnumerable(Of Objects.Node)
        Dim filter As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processId))
        filter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Scope", IListFilter.CompareType.Equal, scope)))
        Return DataMapper.DBContext.ListItems(Of Objects.Node)(Nothing, filter, Nothing, 0, 0, Nothing, True, CacheType.AllowCache)
    End Function


    ''' <summary>
    ''' recupera as informações das atividades que compoem o fluxo de trabalho
    ''' </summary>
    ''' <param name="processId">identificador do processo</param>
    ''' <param name="useCache">se true, permite o uso de cache na leitura</param>
    Public Function List(ByVal processId As Integer, ByVal useCache As Boolean) As IEnumerable(Of Objects.Node)
        ' Details are loaded, because loadDetails defaults to True.
        Return List(processId, useCache, nothing)
    End Function

    ''' <summary>
    ''' recupera as informações das atividades que compoem o fluxo de trabalho
    ''' </summary>
    ''' <param name="processId">identificador do processo</param>
    Public Function List(ByVal processId As Integer) As IEnumerable(Of Objects.Node)
        ' The cache is never used for this overload.
        Return List(processId, False)
    End Function

#End Region

#Region "*** CREATE METHODS ***"

    ''' <summary>
    ''' cria um novo elemento (atividade, fluxo, atalho, link etc) no processo
    ''' </summary>
    ''' <param name="itemInfo">objeto a ser incluido no fluxo de trabalho</param>
    ''' <returns>identificador do objeto incluido no fluxo</returns>
    Public Function Create(ByRef itemInfo As Objects.Node) As Integer
        Dim result As Integer = 0
        Try
            If itemInfo IsNot Nothing Then
                ' The Identifier must be set before the scope block, since a subprocess start
                ' with no scope takes its own Identifier as scope.
                If String.IsNullOrWhiteSpace(itemInfo.Identifier) Then
                    itemInfo.Identifier = Guid.NewGuid.ToString()
                End If
                Dim updateTime As Date = Now.ToUniversalTime
                ' A node with no LastChange yet gets the current UTC time.
                If Not itemInfo.LastChange.HasValue OrElse itemInfo.LastChange = Date.MinValue Then
                    itemInfo.LastChange = updateTime
                End If
                ' LastChange never moves backwards. For example, if it holds 10:05 UTC and now
                ' is 10:00 UTC, 10:05 is kept.
                itemInfo.LastChange = If(itemInfo.LastChange > updateTime, itemInfo.LastChange, updateTime)
                Dim currentUser As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
                If currentUser IsNot Nothing AndAlso currentUser.Id > 0 Then
                    itemInfo.LastChangeUserId = currentUser.Id
                End If
                ' Start and end nodes are always put in the "main" scope, whatever the caller
                ' sent. ModuleGuid must not be Nothing here, or Equals throws.
                If itemInfo.ModuleGuid.Equals(ClassIds.Inicio, StringComparison.InvariantCultureIgnoreCase) OrElse itemInfo.ModuleGuid.Equals(ClassIds.Fim, StringComparison.InvariantCultureIgnoreCase) Then
                    itemInfo.Scope = "main"
                ElseIf itemInfo.ModuleGuid.Equals(ClassIds.InicioSubprocesso, StringComparison.InvariantCultureIgnoreCase) Then
                    If String.IsNullOrWhiteSpace(itemInfo.Scope) Then
                        itemInfo.Scope = itemInfo.Identifier
                    End If
                End If
                ' The node is inserted before its linked record is created because
                ' CreateWorkflowElement stores node.Id as the record's PartId. The second
                ' UpdateItem then saves the ActivityId it returns, along with any IsConfigured
                ' flag it set. Ports are saved last because new ports take n.Id as their
                ' NodeId.
                DataMapper.DBContext.AddItem(itemInfo)
                If itemInfo.Id > 0 Then
                    result = itemInfo.Id
                    'Pos cria o ActivityId
                    itemInfo.ActivityId = CreateWorkflowElement(itemInfo)
                    'Atualiza os dados
                    DataMapper.DBContext.UpdateItem(itemInfo)
                    'salva as configurações dos portos
                    SaveNodePorts(itemInfo)
                End If
            End If
            Return result
        Catch ex As Exception
             ' On any failure after the insert, the node is removed again and the exception is
             ' logged and rethrown. Delete uses the node in memory, so removing the linked
             ' record depends on the ActivityId set on it.
             If result > 0 Then
                Delete(itemInfo)
             End If
            Events.Raise(EventTypes.Failure, "Node insert", ex.ToString(), EventCodes.CannotAddItem)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ports with Id 0 are inserted and attached to this node. Existing ports are updated as
    ''' they are, keeping their NodeId. Ports missing from the list are not deleted. A null or
    ''' empty list saves nothing and leaves n.Ports as it was.
    ''' </summary>
    Private Sub SaveNodePorts(ByRef n As Objects.Node)
        If n IsNot Nothing AndAlso n.Ports IsNot Nothing AndAlso n.Ports.Any Then
            ' salva todos os portos que foram incluídos
            Dim updatedPortList As New List(Of NodePort)
            For Each p In n.Ports
                If String.IsNullOrWhiteSpace(p.Identifier) Then
                    p.Identifier = Guid.NewGuid.ToString()
                End If
                If p.Id = 0 Then
                    p.NodeId = n.Id
                    DataMapper.DBContext.AddItem(p)
                Else
                    DataMapper.DBContext.UpdateItem(p)
                End If
                updatedPortList.Add(p)
            Next
            ' This replaces whatever enumerable the caller passed with a concrete list of the
            ' saved ports.
            n.Ports = updatedPortList
        End If
    End Sub

#End Region

#Region "*** UPDATE METHODS ***"

    ''' <summary>
    ''' atualiza datas de última alteração do elemento de fluxo. em processos com milhares de objetos, não é recomendável manter
    ''' </summary>
    ''' <param name="id">identificador do nó</param>
    Friend Sub UpdateLastChange(id As Integer)
        ' Errors are swallowed on purpose. GetInfo loads ports, activities and dependencies
        ' and may save once more, so each call costs several queries.
        Try
            Dim updateData As Objects.Node = GetInfo(id)
            If updateData IsNot Nothing Then
                Dim updateTime As Date = Now.ToUniversalTime
                If updateData.LastChange = Date.MinValue Then
                    updateData.LastChange = updateTime
                End If
                updateData.LastChange = If(updateData.LastChange > updateTime, updateData.LastChange, updateTime)
                Dim currentUser As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
                If currentUser IsNot Nothing AndAlso currentUser.Id > 0 Then
                    updateData.LastChangeUserId = currentUser.Id
                End If
                DataMapper.DBContext.UpdateItem(updateData)
            End If
        Catch ex As Exception
            ' não precisa reportar o erro... em trocas de vários nós em processos muito grandes, poderia ficar deselegante...
        End Try
    End Sub

    ''' <summary>
    ''' atualiza os dados de um nó
    ''' </summary>
    ''' <param name="itemInfo">informações a serem atualizadas para a atividade</param>
    Public Sub Update(ByRef itemInfo As Objects.Node)
        If itemInfo IsNot Nothing Then
            Dim updateTime As Date = Now.ToUniversalTime
            If itemInfo.LastChange = Date.MinValue Then
                itemInfo.LastChange = updateTime
            End If
            itemInfo.LastChange = If(itemInfo.LastChange > updateTime, itemInfo.LastChange, updateTime)
            Dim currentUser As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
            If currentUser IsNot Nothing AndAlso currentUser.Id > 0 Then
                itemInfo.LastChangeUserId = currentUser.Id
            End If

            If String.IsNullOrWhiteSpace(itemInfo.Identifier) Then
                ' A blank Identifier is recovered from the stored node, so the node must exist
                ' in the database. That GetInfo also refreshes the title and may itself save
                ' the node.
                itemInfo.Identifier = GetInfo(itemInfo.Id).Identifier
            End If

            ' A comment node is configured only when it has a non-blank description; for
            ' example, " " leaves it unconfigured.
            If ClassIds.Comentarios.Equals(itemInfo.ModuleGuid, StringComparison.OrdinalIgnoreCase) Then
                itemInfo.IsConfigured = Not String.IsNullOrWhiteSpace(itemInfo.Description)
            End If
            DataMapper.DBContext.UpdateItem(itemInfo)
        End If

    End Sub

#End Region

#Region "*** DELETE METHODS ***"

    ''' <summary>
    ''' Rotina que apaga o elemento do fluxo de trabalho na base e invoca os eventos do objeto
    ''' </summary>
    ''' <param name="id">nó a ter seus dados apagados</param>
    Public Sub Delete(ByVal id As Integer)
        ' An unknown id is a no-op.
        Dim n As Objects.Node = DataMapper.DBContext.GetItem(Of Objects.Node)(id)
        If n IsNot Nothing Then
            Delete(n)
        End If
    End Sub

    ''' <summary>
    ''' Rotina que apaga o elemento do fluxo de trabalho na base e invoca os eventos do objeto
    ''' </summary>
    ''' <param name="item">nó a ser apagado</param>
    Private Sub Delete(ByRef item As Objects.Node)
        ' The linked record is removed before the node, while ActivityId can still be read
        ' from it.
        RemoveWorkflowElement(item)
        DataMapper.DBContext.DeleteItem(item)
    End Sub

#End Region

#Region "*** WORKFLOW ELEMENTS SUPPORT METHODS ***"


    ''' <summary>
    ''' Rotina que cria a estrutura básica dependente de cada elemento inserido no fluxo de trabalho. Executada pelo método Create
    ''' </summary>
    ''' <param name="node">objeto de nó contendo as informações para a criação</param>
    Private Function CreateWorkflowElement(ByRef node As Objects.Node) As Integer
        ' The returned value becomes node.ActivityId. Condenser, distributor, no-return point,
        ' cancel and end nodes return node.Id itself because they have no separate record.
        ' Comment nodes fall out of the Select and return 0.
        Dim result As Integer = 0
        If node IsNot Nothing Then
            Dim oModule = DrataVia.WFWorkflow.Domain.Modulo.GetInfobyGuid(node.ModuleGuid)
            ' ToUpper is needed because the ClassIds constants are uppercase and Select Case
            ' compares strings exactly.
            Select Case node.ModuleGuid.ToUpper()
                Case ClassIds.Condensador
                    node.IsConfigured = True
                    Return node.Id
                Case ClassIds.Distribuidor, ClassIds.PontoSemVolta, ClassIds.CancelaItem
                    'Não possui entidades associadas. Apenas salva o nó
                    Return node.Id
                Case ClassIds.AtalhoDestino
                    Dim entidade As New Objects.Atalho
                    With entidade
                        .Direcao = Constantes.DirecaoLink.Entrada
                        .Nome = node.Title
                        .ParentId = 0
                        .PartId = node.Id
                        .ProcessoId = node.ProcessId
                    End With
                    entidade.Id = DrataVia.WFWorkflow.Domain.Atalho.Create(entidade)
                    ' Any Id below 1 from a Create call is treated as a failure. The exception
                    ' lets Create remove the node it has just inserted.
                    If entidade.Id < 1 Then Throw New Exception
                    'Atalho/Link/Ponte criado
                    Return entidade.Id
                Case ClassIds.AtalhoOrigem
                    Dim entidade As New Objects.Atalho
                    With entidade
                        .Direcao = Constantes.DirecaoLink.Saida
                        .Nome = node.Title
                        .ParentId = 0
                        .PartId = node.Id
                        .ProcessoId = node.ProcessId
                    End With
                    entidade.Id = DrataVia.WFWorkflow.Domain.Atalho.Create(entidade)
                    If entidade.Id < 1 Then Throw New Exception
                    'Atalho/Link/Ponte criado
                    Return entidade.Id
                Case ClassIds.Decisao
                    Dim entidade As New Objects.Decisao
                    With entidade
                        .Assinar = False
                        .Etapa = DrataVia.WFWorkflow.Domain.EtapaProcesso.GetInfo(1, Nothing)
                        .Nome = node.Title
                        .Ordem = 1
                        .PartId = node.Id
                        .QtdUsers = 1
                        .Status = ""
                    End With
                    entidade.Id = DrataVia.WFWorkflow.Domain.Decisao.Create(entidade)
                    If entidade.Id < 1 Then Throw New Exception
                    'Decisão criada
                    Return entidade.Id
                Case ClassIds.Etapa
                    Dim entidade As New Objects.EtapaProcesso

                    With entidade
                        .Acesso = (-1).ToString()
                        .Atribuicao = False
                        .GrpDelegavel = 0
                        .Nome = node.Title
                        .PartId = node.Id
                        .PerfilRestricao = 0
                        .ProcessoId = node.ProcessId
                        .TipoEtapa = Constantes.TipoEtapa.Etapa
                        ' The creating user becomes the stage's manager, for example user 42
                        ' gives "u42;". Unlike LastChangeUserId in Create, this line needs a
                        ' current user to exist.
                        .Gestores = $"u{ValdaRex.Management.Settings.CurrentUser.Id};"
                    End With


                    entidade.Id = DrataVia.WFWorkflow.Domain.EtapaProcesso.Create(entidade)
                    If entidade.Id < 1 Then Throw New Exception
                    'Etapa criada
                    Return entidade.Id
                Case ClassIds.Fim
                    node.IsConfigured = True
                    Return node.Id
                ' A process has at most one initial stage. If EtaInicial is already set, that
                ' stage is reused and rewritten. Only a newly created stage is written back to
                ' the process as EtaInicial.
                Case ClassIds.Inicio
                    Dim proc = DrataVia.WFWorkflow.Domain.Processo.GetInfo(node.ProcessId)
                    Dim entidade As Objects.EtapaProcesso
                    If proc.EtaInicial > 0 Then
                        entidade = DrataVia.WFWorkflow.Domain.EtapaProcesso.GetInfo(proc.EtaInicial, Nothing)
                    Else
                        entidade = New Objects.EtapaProcesso
                    End If
                    With entidade
                        ' A non-empty "WFWorkflow.StartProcessAccess" setting replaces the
                        ' default access value of -2.
                        If Not String.IsNullOrEmpty(Library.Settings.GetSetting("WFWorkflow.StartProcessAccess", String.Empty)) Then .Acesso = Library.Settings.GetSetting("WFWorkflow.StartProcessAccess", -2).ToString() Else .Acesso = (-2).ToString()
                        .Atribuicao = False
                        .GrpDelegavel = 0
                        .Nome = node.Title
                        .PartId = node.Id
                        .PerfilRestricao = 0
                        .ProcessoId = node.ProcessId
                        .TipoEtapa = Constantes.TipoEtapa.PontoDeSaida
                        .Gestores = $"u{ValdaRex.Management.Settings.CurrentUser.Id};"
                        .AutoExec = True
                    End With
                    If entidade.Id = 0 Then
                        entidade.Id = DrataVia.WFWorkflow.Domain.EtapaProcesso.Create(entidade)
                        If entidade.Id < 1 Then Throw New Exception
                        node.ActivityId = entidade.Id
                        proc.EtaInicial = entidade.Id
                        DrataVia.WFWorkflow.Domain.Processo.Update(proc)
                    Else
                        DrataVia.WFWorkflow.Domain.EtapaProcesso.Update(entidade)
                    End If
                    node.IsConfigured = True
                    'Etapa inicial criada
                    Return entidade.Id
                Case ClassIds.Observador
                    Dim entidade As New Objects.Observador
                    With entidade
                        .ListaAcesso = ""
                        .Nome = node.Title
                        .PartId = node.Id
                        .ProcessoId = node.ProcessId
                    End With


                    entidade.Id = DrataVia.WFWorkflow.Domain.Observador.Create(entidade)
                    If entidade.Id < 1 Then
                        Throw New Exception
                    End If
                    'Observador criado
                    Return entidade.Id
                Case ClassIds.FiltroOrigem
                    Dim entidade As New Objects.Filtro With {.Nome = node.Title, .PartId = node.Id, .ProcessoId = node.ProcessId}
                    entidade.Id = DrataVia.WFWorkflow.Domain.Filtro.Create(entidade)
                    If entidade.Id < 1 Then Throw New Exception
                    'Filtro criado
                    Return entidade.Id
                Case ClassIds.PontoEntrada
                    Dim et As New Objects.EtapaProcesso
                    With et
                        .Acesso = (-2).ToString()
                        .Atribuicao = False
                        .GrpDelegavel = 0
                        ' The node Id is added to the stage name, for example "Entrada [57]".
                        ' The entry point record keeps the plain title. The stage is created
                        ' first because the entry point needs its EtapaID.
                        .Nome = $"{node.Title} [{node.Id}]"
                        .PartId = node.Id
                        .PerfilRestricao = 0
                        .ProcessoId = node.ProcessId
                        .TipoEtapa = Constantes.TipoEtapa.PontoDeSaida
                        .Gestores = $"u{ValdaRex.Management.Settings.CurrentUser.Id};"
                    End With
                    et.Id = DrataVia.WFWorkflow.Domain.EtapaProcesso.Create(et)
                    If et.Id < 1 Then
                        Throw New Exception
                    End If
                    Dim pe As New Objects.PontoEntrada
                    With pe
                        .EtapaID = et.Id
                        .Nome = node.Title
                        .PartId = node.Id
                        .ProcessoId = node.ProcessId
                        .Status = ""
                    End With
                    pe.Id = DrataVia.WFWorkflow.Domain.PontoEntrada.Create(pe)
                    If pe.Id < 1 Then
                        EtapaProcesso.Delete(et.Id)
                        Throw New Exception
                    End If
                    'Ponto de entrada criado
                    Return pe.Id
                Case ClassIds.Comentarios
                    ' A comment node counts as configured at creation only when its module has
                    ' no admin page.
                    If oModule IsNot Nothing AndAlso String.IsNullOrWhiteSpace(oModule.ASPXAdm) Then
                        node.IsConfigured = True
                    End If
                Case Else
                    ' Atividades
                    Dim inputPorts As IEnumerable(Of NodePort) = New List(Of NodePort)
                    If node.Ports IsNot Nothing Then
                        inputPorts = node.Ports.Where(Function(p) p.IsInputPort()).Select(Function(p) p).ToArray
                    End If
                    ' cria a atividade
                    Dim act As New Objects.Atividade()
                    With act
                        .ModuloId = oModule.Id
                        .ModuloGUID = node.ModuleGuid
                        .Nome = node.Title
                        .PartId = node.Id
                        .ProcessoId = node.ProcessId
                    End With
                    act.Id = Atividade.Create(act)
                    If act.Id < 1 Then
                        Throw New Exception
                    End If
                    node.ActivityId = act.Id

                    'Verificar o tipo de atividade para Incluir a saida que sera usada no roteamento
                    If (oModule.TipoSaida = Constantes.TipoSaida.Anexos Or oModule.TipoSaida = Constantes.TipoSaida.Registros) Then
                        'Cria Saida
                        Dim saida As New Objects.AtividadeSaida
                        With saida
                            .Atividade = act
                            ' For example, activity "Aprovar" with Id 15 gives the output
                            ' title "RET_Aprovar [15]". An output is created only for modules
                            ' whose TipoSaida is Anexos or Registros.
                            .Titulo = "RET_" & act.Nome & " [" & CStr(act.Id) & "]"
                            .Valor = ""
                        End With
                        saida.Id = AtividadeSaida.Create(saida, True)

                        'Carrega as portas da atividade
                        ListNodePorts(node)
                        'Adiciona a porta de saida ao NODE visualização(Porta retorno padrão) que sera retornada
                        node.Ports = inputPorts.Union(node.Ports).ToArray ' merge collections

                        ' This check runs after the ports are reloaded, so a failed output
                        ' still throws, and Create then removes the node.
                        If saida.Id < 1 Then
                            Throw New Exception
                        End If
                    End If

                    ' Atividade criada
                    Return act.Id
            End Select
        End If
        Return result

    End Function

    ''' <summary>
    ''' rotina que apaga as dependências da atividade/link/atalho etc...
    ''' </summary>
    ''' <param name="item">nó cujas dependências são apagadas</param>
    Private Sub RemoveWorkflowElement(ByRef item As Objects.Node)
        ' Remove os dados do fluxo
        Select Case Constantes.ClassIds.RecuperaTipo(item.ModuleGuid)
            Case Constantes.ComponenteProcesso.Atalho
                Atalho.Delete(item.ActivityId)
            Case Constantes.ComponenteProcesso.Decisao
                Decisao.Delete(item.ActivityId)
            Case Constantes.ComponenteProcesso.Etapa, Constantes.ComponenteProcesso.Inicio
                EtapaProcesso.Delete(item.ActivityId)
            Case Constantes.ComponenteProcesso.Observador
                Observador.Delete(item.ActivityId)
            Case Constantes.ComponenteProcesso.FiltroOrigem
                Filtro.Delete(item.ActivityId)
            Case Constantes.ComponenteProcesso.PontoDeEntrada
                Dim pt As Objects.PontoEntrada = PontoEntrada.GetInfo(item.ActivityId)
                ' If the entry point cannot be found, neither it nor its stage is removed.
                ' When it is found, the stage is deleted before the entry point.
                If pt Is Nothing Then Exit Sub
                EtapaProcesso.Delete(pt.EtapaID)
                PontoEntrada.Delete(item.ActivityId)
            Case Constantes.ComponenteProcesso.CondensadorC
                ' Condenser entries are listed by the node Id, not by ActivityId.
                Dim e As IEnumerable(Of Objects.EtapaCondensador) = EtapaCondensador.List(item.Id)
                If e Is Nothing Then Exit Sub
                For i As Integer = 0 To e.Count - 1
                    EtapaCondensador.Delete(e(i).Id)
                Next
            ' Module-specific cleanup errors are logged as warnings and swallowed, so
            ' Atividade.Delete below still runs.
            Case Constantes.ComponenteProcesso.Atividade, Constantes.ComponenteProcesso.Subprocesso
                Dim a As Objects.Atividade = Atividade.GetInfo(item.ActivityId)
                If a IsNot Nothing AndAlso a.Id >= 1 Then
                    Try
                        Dim oModule = DrataVia.WFWorkflow.Domain.Modulo.GetInfo(a.ModuloId)
                        Dim moduleInstance = Engine.LorvavexWorkflowModules.GetWorkflowModule(oModule.Guid)

                        ' inicialmente, busca uma classe nova para o workflow
                        If moduleInstance IsNot Nothing Then
                            moduleInstance.Delete(a)
                        Else
                            ' ainda não há uma classe ... iremos receber a instância antiga e por reflexão iremos 
                            ' recuperar o método antigo de exclusão
                            If Not String.IsNullOrWhiteSpace(oModule.ASCXFile) AndAlso oModule.ASCXFile.ToLower.EndsWith("ascx") Then
                                Dim oPage As New System.Web.UI.Page
                                Dim oModuleControl As Object = oPage.LoadControl(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Modules & "WFWorkflow/Modules/" & oModule.ASCXFile)
                                ' The interface is looked up by name, so the control only has
                                ' to implement an interface called IWFLModule.
                                If oModuleControl.GetType.GetInterface("IWFLModule") IsNot Nothing Then
                                    'WFL V3.0
                                    'O modulo deve ter um metodo para apagar os dados
                                    If Not CType(oModuleControl, IWFLModule).DeleteItem(a.Id) Then
                                        Throw New Exception("Error deleting information for module " & oModule.ASCXFile)
                                    End If
                                Else
                                    Throw New Exception("One workflow module must implement either IWFLLote")
                                End If
                            End If
                        End If
                    Catch e As Exception
                        Events.Raise(EventTypes.Warning, "Workflow.Activity.Delete", e.ToString, EventCodes.CannotDeleteItem)
                    End Try
                    Atividade.Delete(item.ActivityId)
                End If
        End Select

    End Sub


    ''' <summary>
    ''' recupera as propriedades de um elemento de fluxo de trabalho e atualiza, caso sejam detectadas alterações no objeto de fluxo e no objeto de ligação
    ''' </summary>
    ''' <param name="item">objeto de visualização a terter atualização feita nele</param>
    Private Sub ReadWorkflowElementData(ByRef item As Objects.Node)
        ' Reading a node can write it. When the linked record's name differs from the stored
        ' title, Update saves the node and moves its LastChange. GetInfo and List(loadDetails)
        ' both come through here.
        Dim currentTitle As String = item.Title
        Select Case item.ModuleGuid.ToUpper()
            Case ClassIds.Etapa, ClassIds.Inicio
                Dim etapaInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(item.ActivityId, Nothing)
                If etapaInfo IsNot Nothing Then
                    item.Title = etapaInfo.Nome
                End If
            Case ClassIds.PontoEntrada
                Dim ponto As Objects.PontoEntrada = PontoEntrada.GetInfo(item.ActivityId)
                If ponto IsNot Nothing Then
                    item.Title = ponto.Nome
                End If
            Case ClassIds.Decisao
                Dim decisaoInfo As Objects.Decisao = Decisao.GetInfo(item.ActivityId)
                If decisaoInfo IsNot Nothing Then
                    item.Title = decisaoInfo.Nome
                End If
            Case ClassIds.AtalhoDestino, ClassIds.AtalhoOrigem
                Dim atalhoInfo As Objects.Atalho = Atalho.GetInfo(item.ActivityId)
                If atalhoInfo IsNot Nothing Then
                    item.Title = atalhoInfo.Nome
                    item.NodeColor = atalhoInfo.Cor
                End If
            Case ClassIds.Observador
                Dim observer As Objects.Observador = Observador.GetInfo(item.ActivityId)
                If observer IsNot Nothing Then
                    item.Title = observer.Nome
                End If
            Case ClassIds.FiltroOrigem
                Dim filterInfo As Objects.Filtro = Filtro.GetInfo(item.ActivityId)
                If filterInfo IsNot Nothing Then
                    item.Title = filterInfo.Nome
                End If
            ' These types have no linked record with a name, so the node keeps its own title.
            Case ClassIds.Comentarios, ClassIds.Condensador, ClassIds.Fim, ClassIds.Distribuidor, ClassIds.PontoSemVolta, ClassIds.CancelaItem
            Case Else
                'Verificar o tipo de componente atividade e recuperar suas informações
                Dim activity = Atividade.GetInfo(item.ActivityId)
                If activity IsNot Nothing Then
                    item.Title = activity.Nome
                End If
        End Select
        ' Only the title is compared, so a changed NodeColor from a shortcut is not saved by
        ' itself. VB string comparison treats Nothing and "" as equal, so that change causes
        ' no save.
        If currentTitle <> item.Title Then
            Update(item)
        End If
    End Sub

#End Region

End Module
