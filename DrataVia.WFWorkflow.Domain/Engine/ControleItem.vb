' Creates, links, closes, deletes and restarts workflow items and the process items that put them
' into a given process. GeraItemProcesso validates the process and its start step, saves a new
' workflow item and a process item, names it and creates its folder, while AdicionaItemProcesso
' attaches a process item to a workflow item that already exists. Closing goes through
' FinalizaItemProcesso, which fills a ThreadController with the item and its path and runs the
' close on a new thread or inline. Restarting reverses a close with stored procedures and cache
' reloads. Process item inserts share the module-wide processItemSync lock, and most errors are
' reported as Monitoring events rather than thrown.
Imports DrataVia.Library

Namespace Engine

Public Module ControleItem

#Region " Vars "

  ''' <summary>
  ''' Shared lock object for every SyncLock in this module. It serialises ItemProcessoAtivo.Create
  ''' calls only within the current application domain, not across separate processes or servers.
  ''' </summary>
  Private processItemSync As String = "SYNCSTRING"

#End Region

#Region " Processo / Item "

  ''' <summary>
  ''' Runs the same checks GeraItemProcesso makes before it creates anything. It returns False with
  ''' an error event when the process or its start step is missing, and False with no event when the
  ''' process is inactive. Otherwise it returns the user's access test against the start step's
  ''' Acesso.
  ''' </summary>
  Public Function PodeGerar(
    userId As Integer,
    processoId As Integer) As Boolean

    ' Get Process Begin Step
    Dim processoInfo As Objects.Processo = Processo.GetInfo(processoId)

    ' An object whose Id is 0 is treated the same as no result.
    If processoInfo Is Nothing OrElse processoInfo.Id = 0 Then
      Monitoring.Events.Raise(
        Monitoring.EventTypes.Error,
        "WFWorkflow GeraItemProcesso",
        "Process not found - ID:" & processoId,
        Monitoring.EventCodes.Workflow,
        Nothing)

      Return False
    End If

    ' An inactive process returns False without raising an event, unlike the two missing cases.
    If Not processoInfo.Ativo Then
      Return False
    End If

    Dim etapaInicialInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(processoInfo.EtaInicial, Nothing)

    ' The start step check uses Id < 1, so zero and negative ids both count as missing.
    If etapaInicialInfo Is Nothing OrElse etapaInicialInfo.Id < 1 Then
      Monitoring.Events.Raise(
        Monitoring.EventTypes.Error,
        "WFWorkflow GeraItemProcesso",
        "Start step not found - ID:" & processoInfo.EtaInicial & " ProcessId : " & processoInfo.Id,
        Monitoring.EventCodes.Workflow,
        Nothing)

      Return False
    End If

    Return Tools.Acesso.TestaAcesso(userId, etapaInicialInfo.Acesso)

  End Function

  ''' <summary>
  ''' Creates a new workflow item plus its first process item in processoId and returns both ids in
  ''' a RetornoGeracao. Validation failures return a specific code. Any exception after validation,
  ''' including a failed insert, is logged and turned into UnknowError, so callers must check the
  ''' code rather than catch.
  ''' </summary>
  Public Function GeraItemProcesso(
    userId As Integer,
    processoId As Integer,
    localidadeId As Integer,
    Optional areaOrigem As Integer = 1,
    Optional itemOrigem As Integer = 0,
    Optional itemName As String = "",
    Optional prioridade As Integer = 0,
    Optional statusInicial As String = "",
    Optional param1 As String = "",
    Optional param2 As String = "",
    Optional param3 As String = "") As Objects.Execucao.RetornoGeracao

    Try

#Region " Validacoes "

      ' Get Process Begin Step
      Dim processoInfo As Objects.Processo = Processo.GetInfo(processoId)

      If processoInfo Is Nothing OrElse processoInfo.Id = 0 Then

        Monitoring.Events.Raise(
          Monitoring.EventTypes.Error,
          "WFWorkflow GeraItemProcesso",
          "Process not found - ID:" & processoId,
          Monitoring.EventCodes.Workflow,
          Nothing)

        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.ProcessoNaoEncontrado)

      End If

      If Not processoInfo.Ativo Then
        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.ProcessoInativo)
      End If

      Dim etapaInicialInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(processoInfo.EtaInicial, Nothing)

      If etapaInicialInfo Is Nothing OrElse etapaInicialInfo.Id < 1 Then

        Monitoring.Events.Raise(
          Monitoring.EventTypes.Error,
          "WFWorkflow GeraItemProcesso",
          "Start step not found - ID:" & processoInfo.EtaInicial & " ProcessId : " & processoInfo.Id,
          Monitoring.EventCodes.Workflow,
          Nothing)

        ' A missing start step also reports ProcessoNaoEncontrado, so callers can't tell it from a
        ' missing process by the code alone.
        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.ProcessoNaoEncontrado)

      End If

      ' Verifica o acesso ao workflow/etapa inicial
      If Not Tools.Acesso.TestaAcesso(userId, etapaInicialInfo.Acesso) Then
        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.AcessoNegado)
      End If

#End Region

#Region " Item Workflow / ItemProcesso "

      ' Nome is stored as given, or empty when Nothing, and may be replaced further down once the
      ' process item id exists. DataInicio takes local time from Now.
      Dim itemInfo As New Objects.ItemWorkflow With {
          .AreaOrigem = areaOrigem,
          .DataInicio = Now,
          .ItemOrigem = itemOrigem,
          .Nome = If(itemName, String.Empty),
          .ReadOnly = False,
          .Status = statusInicial,
          .UsuOwner = userId,
          .ProcessoOrigem = processoId,
          .Param1 = param1,
          .Param2 = param2,
          .Param3 = param3
      }

      ' Salva o item no banco de dados
      If ItemWorkflowAtivo.Create(itemInfo) < 1 Then

        ' The exception message carries the inputs, so the event raised in the catch block shows
        ' which creation failed.
        Dim errorMessage As New System.Text.StringBuilder("Create workflow item error.")
        errorMessage.AppendFormat(" ItemName : {0}", itemName)
        errorMessage.AppendFormat(" AreaOrigem : {0}", areaOrigem)
        errorMessage.AppendFormat(" ItemOrigem : {0}", itemOrigem)
        errorMessage.AppendFormat(" UserId : {0}", userId)
        errorMessage.AppendFormat(" ProcessoId : {0}", processoId)

        Throw New Exception(errorMessage.ToString)

      End If

#End Region

#Region " Item Processo "

      Dim itemProcessoInfo As New Objects.ItemProcesso

      ' Defineo a prioridade de acordo com a default
      If prioridade = 0 Then
        ' A priority of zero means none was chosen; the Valor of the first entry returned by
        ' Prioridade.List becomes the default.
        prioridade = Domain.Prioridade.List().FirstOrDefault.Valor
      End If

      ' The process item holds a reference to the workflow item just saved, and its CounterId
      ' starts at 0.
      With itemProcessoInfo
        .DataInicio = Now
        .Finalizado = False
        .CounterId = 0
        .ListaAcesso = ""
        .Item = itemInfo
        .Prioridade = prioridade
        .ProcessoId = processoId
        .StatusColor = ""
        .Localidade = localidadeId
      End With

      ' Salva
      SyncLock processItemSync
        ' Only the insert is inside the lock; the reload, naming and update that follow run
        ' unlocked.
        If ItemProcessoAtivo.Create(itemProcessoInfo) < 1 Then
          Throw New Exception("Create process item error.")
        End If
      End SyncLock


      ' Carrega o objeto com todas as colunas
      itemProcessoInfo = ItemProcessoAtivo.GetInfo(itemProcessoInfo.Id, Nothing)

      ' Gera o nome real da instância
      ' caso esteja baseado em um contador (counterId)
      ' caso a gestão de nome seja manual, não altera
      If Settings.GetSetting("WFWorkflow.AutoGenerateItemName", True) Then
        ' With the setting on (default True), GetItemName may build the name from the process
        ' title, a counter or the item id. With it off, the caller's name is kept as it is.
        itemInfo.Nome = GetItemName(itemProcessoInfo, processoInfo, etapaInicialInfo)
      Else
        itemInfo.Nome = If(itemInfo.Nome, String.Empty)
      End If

      ' The workflow item is written a second time because its name can depend on ids that only
      ' exist after both inserts.
      ItemWorkflowAtivo.Update(itemInfo)

      Monitoring.Events.Raise(
      Monitoring.EventTypes.Information,
      "WFWorkflow AdicionaItemProcesso",
      "Item:" & itemProcessoInfo.Id & " ProcId:" & itemProcessoInfo.ProcessoId,
      Monitoring.EventCodes.Workflow,
      Nothing)

      Dim returnInfo As New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.NoError)
      returnInfo.ItemProcessoId = itemProcessoInfo.Id
      returnInfo.ItemWorkflowId = itemInfo.Id

      ' The item's folder is created last; an exception here still lands in the catch block and
      ' yields UnknowError.
      Folders.Create(Tools.Dados.GetItemPath(itemInfo, True), Nothing)

      Return returnInfo

#End Region

    Catch ex As Exception

      Monitoring.Events.Raise(
      Monitoring.EventTypes.Error,
      "WFWorkflow GeraItemProcesso",
      ex.ToString,
      Monitoring.EventCodes.Workflow,
      Nothing)

      Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.UnknowError)

    End Try

  End Function

  ''' <summary>
  ''' Produces the final item name. Outside a web request no placeholder expansion happens: a blank
  ''' name becomes the process name plus the workflow item id (process "Compras" with item 42 gives
  ''' "Compras_42"), and a non-blank name is returned unchanged. Inside a request, a blank name is
  ''' first set to the process TituloItem or to a placeholder template, then placeholders are
  ''' expanded against a context value named WFLParams.
  ''' </summary>
  Private Function GetItemName(
    ByVal itemInfo As Objects.ItemProcesso,
    ByVal processo As Objects.Processo,
    ByVal etapaProcesso As Objects.EtapaProcesso) As String

    If String.IsNullOrWhiteSpace(itemInfo.Item.Nome) AndAlso
    System.Web.HttpContext.Current Is Nothing Then
      Return String.Format("{0}_{1}", processo.Nome, itemInfo.Item.Id)
    ElseIf Not String.IsNullOrWhiteSpace(itemInfo.Item.Nome) AndAlso
    System.Web.HttpContext.Current Is Nothing Then
      Return itemInfo.Item.Nome
    End If

    ' TituloItem is used as a template, so any %%WFLParams...%% placeholders in it are expanded
    ' below as well.
    If String.IsNullOrWhiteSpace(itemInfo.Item.Nome) AndAlso Not String.IsNullOrWhiteSpace(processo.TituloItem) Then
      itemInfo.Item.Nome = processo.TituloItem

    ElseIf String.IsNullOrWhiteSpace(itemInfo.Item.Nome) AndAlso String.IsNullOrWhiteSpace(processo.TituloItem) Then

      ' UseCounter selects CounterId instead of the workflow item id as the name suffix.
      If processo.UseCounter Then
        itemInfo.Item.Nome = "%%WFLParams.Processo.Nome%%_%%WFLParams.ItemProcesso.CounterId%%"
      Else
        itemInfo.Item.Nome = "%%WFLParams.Processo.Nome%%_%%WFLParams.ItemProcesso.Item.Id%%"
      End If

    End If

    ' This EtapaItem for the start step is not saved here; it only gives ItemParametro a step
    ' context for placeholder expansion.
    Dim etapaItem As New Objects.EtapaItem With {
        .EtapaId = etapaProcesso.Id,
        .ItemProcessoId = itemInfo.Id,
        .ListaEdicao = "",
        .UserPriority = 0,
        .Gestores = etapaProcesso.Gestores,
        .UsuCriador = itemInfo.Item.UsuOwner,
        .UsuVinculado = 0
    }

    Dim params As New Objects.Execucao.ItemParametro(itemInfo, etapaItem, processo, etapaProcesso)
    ' The context key must match the WFLParams prefix used in the templates, and it must be set
    ' before ReplaceContextStrs reads it.
    Library.Context.SetContextValue("WFLParams", params)

    ' The caller stores the returned string on its own workflow item object.
    Return Library.Context.ReplaceContextStrs(itemInfo.Item.Nome)

  End Function

  ''' <summary>
  ''' Attaches a new process item in processoId to a workflow item that already exists. Unlike
  ''' GeraItemProcesso, it does no access check, no renaming and no folder creation, and a failed
  ''' insert returns UnknowError directly instead of throwing.
  ''' </summary>
  Public Function AdicionaItemProcesso(
    itemInfo As Objects.ItemWorkflow,
    processoId As Integer,
    localidadeId As Integer,
    userId As Integer,
    prioridade As Integer,
    Optional compartilharAnexos As String = "") As Objects.Execucao.RetornoGeracao

    Try

#Region " Validacoes "

      ' Get Process Begin Step
      Dim processoInfo As Objects.Processo = Processo.GetInfo(processoId)

      If processoInfo Is Nothing OrElse processoInfo.Id = 0 Then

        Monitoring.Events.Raise(
          Monitoring.EventTypes.Error,
          "WFWorkflow GeraItemProcesso",
          "Process not found - ID:" & processoId,
          Monitoring.EventCodes.Workflow,
          Nothing)

        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.ProcessoNaoEncontrado)

      End If

      If Not processoInfo.Ativo Then
        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.ProcessoInativo)
      End If

      Dim etapaInicialInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(processoInfo.EtaInicial, Nothing)

      If etapaInicialInfo Is Nothing OrElse etapaInicialInfo.Id < 1 Then
        Monitoring.Events.Raise(
          Monitoring.EventTypes.Error,
          "WFWorkflow GeraItemProcesso",
          "Start step not found - ID:" & processoInfo.EtaInicial & " ProcessId : " & processoInfo.Id,
          Monitoring.EventCodes.Workflow,
          Nothing)

        Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.ProcessoNaoEncontrado)
      End If

#End Region

#Region " Item Processo "

      ' Defineo a prioridade de acordo com a default
      If prioridade = 0 Then
        prioridade = Domain.Prioridade.List().FirstOrDefault.Valor
      End If

      Dim itemProcessoInfo As New Objects.ItemProcesso

      With itemProcessoInfo
        .DataInicio = Now
        .Finalizado = False
        .CounterId = 0
        .ListaAcesso = ""
        .Item = itemInfo
        .Prioridade = prioridade
        .ProcessoId = processoId
        .Localidade = localidadeId
        .StatusColor = ""
        ' CompartilharAnexos is set only on this path; GeraItemProcesso leaves it at its default.
        .CompartilharAnexos = compartilharAnexos
      End With

      ' Salva
      SyncLock processItemSync
        If ItemProcessoAtivo.Create(itemProcessoInfo) < 1 Then

          Monitoring.Events.Raise(
            Monitoring.EventTypes.Error,
            "WFWorkflow AdicionaItemProcesso",
            "Create process item error.",
            Monitoring.EventCodes.Workflow,
            Nothing)

          ' Returning from inside SyncLock releases the lock as the block exits.
          Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.UnknowError)

        End If
      End SyncLock

#End Region

#Region " Folders "

      Monitoring.Events.Raise(
      Monitoring.EventTypes.Information,
      "WFWorkflow AdicionaItemProcesso",
      "Item:" & itemProcessoInfo.Id & " ProcId:" & itemProcessoInfo.ProcessoId,
      Monitoring.EventCodes.Workflow,
      Nothing)

      Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.NoError) With {
        .ItemWorkflowId = itemInfo.Id,
        .ItemProcessoId = itemProcessoInfo.Id
      }

#End Region

    Catch ex As Exception

      Monitoring.Events.Raise(
      Monitoring.EventTypes.Error,
      "WFWorkflow AdicionaItemProcesso",
      ex.ToString,
      Monitoring.EventCodes.Workflow,
      Nothing)

      Return New Objects.Execucao.RetornoGeracao(Objects.Constantes.RetornoGeracao.UnknowError)

    End Try

  End Function

#End Region

#Region " Relationed Item "

  ''' <summary>
  ''' Finds a process item in processoId related to the given workflow item. The search runs in a
  ''' fixed order and stops at the first hit: the item itself, then its origin item (ItemOrigem),
  ''' then the items ItemWorkflow.List returns for this item's id, then those it returns for the
  ''' origin id. Returns Nothing when every search fails.
  ''' </summary>
  Public Function PegaItemRelacionado(itemWorkflow As Objects.ItemWorkflow, processoId As Integer, somenteAtivo As Boolean) As Objects.Interfaces.IWItemProcesso

    Dim returnedItem As Objects.Interfaces.IWItemProcesso

    returnedItem = GetReturnItem(ItemProcess.List(itemWorkflow.Id, -1, -1, ""), processoId, somenteAtivo)
    If returnedItem IsNot Nothing Then
      Return returnedItem
    End If

    ' An ItemOrigem of 0 or less means there is no origin item, so both origin-based searches are
    ' skipped.
    If itemWorkflow.ItemOrigem > 0 Then
      returnedItem = GetReturnItem(ItemProcess.List(itemWorkflow.ItemOrigem, -1, -1, ""), processoId, somenteAtivo)
      If returnedItem IsNot Nothing Then
        Return returnedItem
      End If

    End If

    Dim itemsNoSons = Domain.ItemWorkflow.List(0, Nothing, Nothing, itemWorkflow.Id, True)
    For index = 0 To itemsNoSons.Count - 1
      returnedItem = GetReturnItem(ItemProcess.List(itemsNoSons(index).Id, -1, -1, ""), processoId, somenteAtivo)
      If returnedItem IsNot Nothing Then
        Return returnedItem
      End If

    Next

    If itemWorkflow.ItemOrigem > 0 Then
      Dim otherSons = Domain.ItemWorkflow.List(0, Nothing, Nothing, itemWorkflow.ItemOrigem, True)
      For index = 0 To otherSons.Count - 1
        returnedItem = GetReturnItem(ItemProcess.List(otherSons(index).Id, -1, -1, ""), processoId, somenteAtivo)
        If returnedItem IsNot Nothing Then
          Return returnedItem
        End If
      Next

    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' Picks the process item from one list. It prefers the most recent unfinished item of processoId
  ''' by DataInicio. Only when none exists and somenteAtivo is False does it take the most recent
  ''' item of any state. Example: items started at times 10 (finished) and 5 (open) give the one at
  ''' 5; with somenteAtivo True and both finished, the result is Nothing.
  ''' </summary>
  Private Function GetReturnItem(itemsList As IEnumerable(Of Objects.Interfaces.IWItemProcesso), processoId As Integer, somenteAtivo As Boolean) As Objects.Interfaces.IWItemProcesso

    Dim returnedItem As Objects.Interfaces.IWItemProcesso = Nothing

    If itemsList IsNot Nothing AndAlso itemsList.Any Then

      returnedItem = (From p In itemsList
                     Where p.ProcessoId = processoId AndAlso Not p.Finalizado
                     Select p
                     Order By p.DataInicio Descending
                     ).FirstOrDefault

      If returnedItem Is Nothing AndAlso Not somenteAtivo Then
        returnedItem = (From p In itemsList
                       Where p.ProcessoId = processoId
                       Select p
                       Order By p.DataInicio Descending
                       ).FirstOrDefault
      End If
    End If

    Return returnedItem
  End Function


#End Region

#Region " Close and Delete Item "

  ''' <summary>
  ''' Deletes on the caller's thread, first the item's folder and then the workflow item row. Ids
  ''' below 1 and unknown items are ignored without error, and exceptions from either delete reach
  ''' the caller.
  ''' </summary>
  Public Sub ExcluiItem(itemWorkflowId As Integer)

    If itemWorkflowId < 1 Then Exit Sub

    Dim itemWorkflowInfo = ItemWorkflow.GetInfo(itemWorkflowId, Nothing)

    If itemWorkflowInfo Is Nothing OrElse itemWorkflowInfo.Id < 1 Then Exit Sub

    ' Delete files
    Folders.Delete(Tools.Dados.GetItemPath(itemWorkflowInfo, True), Nothing)

    ' Delete Item
    ItemWorkflow.Delete(itemWorkflowInfo.Id)

  End Sub

  ''' <summary>
  ''' Carries the id and folder path into a background thread so the item can be deleted without
  ''' blocking the caller.
  ''' </summary>
  Private Class DeleteThreadControl

    Public itemWorkflowId As Integer
    Public itemPath As String

    ''' <summary>
    ''' Exceptions are logged here, not rethrown. If the folder delete fails, the database row is also left in
    ''' place.
    ''' </summary>
    Private Sub DeleteItem()

      Try

        Folders.Delete(itemPath, Nothing)
        ItemWorkflow.Delete(itemWorkflowId)

      Catch ex As Exception

        Monitoring.Events.Raise(
          Monitoring.EventTypes.Error,
          "WFWorkflow ExcluiItem",
          ex.ToString,
          Monitoring.EventCodes.Workflow,
          Nothing)

      End Try

    End Sub

    Public Sub ExecDelete()
      ' The thread is started and not joined, so ExecDelete returns before the delete finishes.
      Dim thThread As New Threading.Thread(New Threading.ThreadStart(AddressOf DeleteItem))
      thThread.Start()
    End Sub

  End Class

  ''' <summary>
  ''' Asynchronous counterpart of the id-based overload. The path is computed on the caller's thread
  ''' from the object passed in, without reloading it, and the delete runs on a new thread whose
  ''' errors appear only as Monitoring events.
  ''' </summary>
  Public Sub ExcluiItem(itemWorkflow As Objects.ItemWorkflow)

    If itemWorkflow Is Nothing OrElse itemWorkflow.Id < 1 Then Exit Sub

    Dim threadControl As New DeleteThreadControl With {
      .itemPath = Tools.Dados.GetItemPath(itemWorkflow, True),
      .itemWorkflowId = itemWorkflow.Id
    }

    threadControl.ExecDelete()

  End Sub

  Public Sub Finaliza(ExecParams As Objects.Execucao.ExecParametros)

    ' This only acts on process items already flagged Finalizado. It does nothing when
    ' Lorvavex.Workflow.CloseItemInBatchMode is True, and otherwise always closes asynchronously.
    If Not ExecParams.ItemInfo.ItemProcesso.Finalizado OrElse Settings.GetSetting("Lorvavex.Workflow.CloseItemInBatchMode", False) Then
      Exit Sub
    End If

    FinalizaItemProcesso(ExecParams.ItemInfo.ItemProcesso, True)

  End Sub

  ''' <summary>
  ''' Closes a process item that is already flagged Finalizado; unflagged items are ignored. If the
  ''' workflow item still has other active process items, only this process item is closed.
  ''' Otherwise the workflow item is closed too, and that path closes this process item first.
  ''' runAsync chooses between a new thread and the caller's thread.
  ''' </summary>
  Public Sub FinalizaItemProcesso(itemInfo As Objects.ItemProcesso, runAsync As Boolean)

    Try

      If Not itemInfo.Finalizado Then
        Exit Sub
      End If

      ' Looks for active process items of the same workflow item other than this one; any hit
      ' means the workflow item must stay open.
      If (From ip In ItemProcessoAtivo.List(itemInfo.Item.Id, -1, -1, "")
          Where ip.Id <> itemInfo.Id
          Select ip).Any() Then

        Dim threadControl As New ThreadController With {
          .itemProcesso = itemInfo,
          .itemPath = Tools.Dados.GetItemPath(itemInfo.Item, True),
          .rootPath = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.RootContentPhysical
        }

        threadControl.ExecItemProcesso(runAsync)

      Else

        Dim threadControl As New ThreadController With {
          .itemProcesso = itemInfo,
          .itemPath = Tools.Dados.GetItemPath(itemInfo.Item, True),
          .rootPath = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.RootContentPhysical
        }

        threadControl.ExecItemWorkflow(runAsync)

      End If

    Catch ex As Exception

      ' Only errors raised before the close work starts land here, such as in the lookup or the
      ' path building; ThreadController catches and logs its own errors.
      Monitoring.Events.Raise(
        Monitoring.EventTypes.ProcessingError,
        "ControleItem.Finaliza()",
        ex.ToString,
        Monitoring.EventCodes.Workflow,
        Nothing)

    End Try

  End Sub

  ''' <summary>
  ''' Writes a block to a daily text file named yyyyMMdd.txt and raises the same event, but only
  ''' when WFWorkflow.LogCloseItemExec is on (default False). Inside a web request the folder sits
  ''' under the site root's content and logs folders; otherwise WF.LogPath is used. Every exception,
  ''' including I/O errors, is swallowed so that logging cannot break a close.
  ''' </summary>
  Private Sub LogToFile(
    eventType As Monitoring.EventTypes,
    category As String,
    message As String,
    eventCode As Monitoring.EventCodes)

    Try

      If Not Settings.GetSetting("WFWorkflow.LogCloseItemExec", False) Then
        Return
      End If

      Dim path As String = String.Empty

      If System.Web.HttpContext.Current IsNot Nothing Then
        path = System.Web.HttpContext.Current.Server.MapPath("/") & "\" & DrataVia.ValdaRex.Management.Settings.FolderName.ContentRoot & "\" & DrataVia.ValdaRex.Management.Settings.FolderName.Logs
      Else
        path = Settings.GetSetting("WF.LogPath", "C:\LORVAVEX\LOGS")
      End If

      ' Normalises separators in two passes: "D:/a//b" becomes "D:\a\\b" after the first Replace
      ' and "D:\a\b" after the second.
      path = path.Replace("/", "\")
      path = path.Replace("\\", "\")

      If (Not System.IO.Directory.Exists(path)) Then
        System.IO.Directory.CreateDirectory(path)
      End If

      ' There is one file per local date, so concurrent closes append to the same file.
      Dim fileName As String = String.Concat(path, "\", Date.Now.ToString("yyyyMMdd"), ".txt")
      Dim logContent As New System.Text.StringBuilder

      logContent.AppendLine("-------------------------------------")
      logContent.AppendLine("-------------------------------------")
      logContent.AppendLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
      logContent.AppendLine(eventCode.ToString)
      logContent.AppendLine(eventType.ToString)
      logContent.AppendLine(category)
      logContent.AppendLine(message)
      logContent.AppendLine("-------------------------------------")
      logContent.AppendLine("")

      IO.File.AppendAllText(fileName, logContent.ToString)

      Monitoring.Events.Raise(
        eventType,
        category,
        message,
        eventCode,
        Nothing)

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Restarts a closed process item by looking it up in the finished-items store first. If the id
  ''' is not there but exists as an active row, that row's Finalizado and DataFim are cleared and
  ''' the method still throws. For an item that is really closed, it checks that the process exists
  ''' and is active, reopens the workflow item when needed, runs wpr_RestartItemProcess, reloads the
  ''' row, clears its end data and writes a history entry.
  ''' </summary>
  Public Sub ReativaItemProcesso(
    itemProcessoId As Integer)
    Dim log As New System.Text.StringBuilder

    Try

      log.AppendLine("ControleItem.ReativaItemProcesso() Start")

      Dim itemFinalizadoInfo As Objects.ItemProcessoFinalizado = ItemProcessoFinalizado.GetInfo(itemProcessoId, Nothing)
      Dim itemInfo As Objects.ItemProcesso

      If itemFinalizadoInfo Is Nothing OrElse itemFinalizadoInfo.Id = 0 Then
        itemInfo = ItemProcessoAtivo.GetInfo(itemProcessoId, Nothing)
        If itemInfo IsNot Nothing AndAlso itemInfo.Id <> 0 Then
          log.AppendLine("ControleItem.ReativaItemProcesso() Update ItemInfo")
          itemInfo.Finalizado = False
          itemInfo.DataFim = Nothing

          ItemProcessoAtivo.Update(itemInfo)
        End If
        Throw New Exception(String.Format("Restart Item - ItemProcess not found {0}!", itemProcessoId))
      End If

      Dim processoInfoAtual As Objects.Processo = Processo.GetInfo(itemFinalizadoInfo.ProcessoId)

      If processoInfoAtual Is Nothing OrElse processoInfoAtual.Id = 0 Then
        Throw New Exception(String.Format("Process {0} is not found ! Item cannot be restarted!", itemFinalizadoInfo.ProcessoId))
      End If

      If Not processoInfoAtual.Ativo Then
        Throw New Exception(String.Format("Process {0} is not active ! Item cannot be restarted!", itemFinalizadoInfo.ProcessoId))
      End If

      ' Se o ItemWorkflow está finalizado, reativa. Na próxima tentativa de fechamento, não acontecerá pois já está finalizado.
      Dim itemWorkflowInfo = ItemWorkflowAtivo.GetInfo(itemFinalizadoInfo.Item.Id, Nothing)
      ' The workflow item is reopened when it has no active row or its active row has an end date,
      ' and this happens before the process item restart runs.
      If itemWorkflowInfo Is Nothing OrElse itemWorkflowInfo.DataFim.HasValue Then
        ReativaItemWorkflow(itemFinalizadoInfo.Item.Id)
      End If

      log.AppendFormat("Reativando: itemProcessoId [{0}] / itemWorkflowId [{1}] / processoId [{2}]]", itemFinalizadoInfo.Id, itemFinalizadoInfo.Item.Id, itemFinalizadoInfo.ProcessoId)

      log.AppendLine("ControleItem.ReativaItemProcesso() Exec wpr_RestartItemProcess")

      Dim cmd As New DrataVia.DataAccess.Controls.DACommand With {
        .CommandText = "wpr_RestartItemProcess",
        .CommandType = System.Data.CommandType.StoredProcedure
      }

      cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@ITEMPROCESSID", DrataVia.DataAccess.Controls.DATypes.Int))
      cmd.Parameters("@ITEMPROCESSID").Value = itemProcessoId

      DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", cmd, "")

      ' No bulk restart acontece em paralelo e pede bloqueio de linha
      ' Ao voltar as informações, carrega novamente
      DrataVia.DataMapper.DBContext.ClearItemCache(GetType(Objects.ItemProcesso), itemProcessoId.ToString())
      itemInfo = ItemProcessoAtivo.GetInfo(itemProcessoId, Nothing)

      log.AppendLine("ControleItem.ReativaItemProcesso() Update ItemInfo")
      log.AppendLine()
      itemInfo.Finalizado = False
      itemInfo.DataFim = Nothing

      ItemProcessoAtivo.Update(itemInfo)

      ' The history text and the user id come from the current user in UserInfoManager, not from a
      ' parameter.
      Domain.HistoricoItem.Create(
          CType(itemInfo.Item, Objects.ItemWorkflow),
          String.Format(MngGlossary.GetText("msgrestartpr"), processoInfoAtual.Nome, DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName),
          Objects.Constantes.HistoryLogLevel.INFO,
          processoInfoAtual.Id,
          "REATIVADO",
          DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
        )

      log.AppendLine("ControleItem.ReativaItemProcesso() Completed Successfully")

    Catch ex As Exception

      log.AppendLine("ControleItem.ReativaItemProcesso() Execution Error")
      log.AppendLine()
      log.AppendLine(ex.ToString)
      Monitoring.Events.Raise(
        Monitoring.EventTypes.ProcessingError,
        "WFWorkflow ItemProcess Restart",
        log.ToString,
        Monitoring.EventCodes.Portal,
        Nothing)
      ' The caught exception appears only in the event text; callers receive a new exception with
      ' a fixed message.
      Throw New Exception("Cannot restart item.")

    End Try

  End Sub

  ''' <summary>
  ''' Reopens a closed workflow item. If it is not in the finished store but has an active row, only
  ''' DataFim is cleared and the method returns. Otherwise it runs wpr_RestartItemWorkflow, clears
  ''' the cache and reloads the active row, clears DataFim, and writes a history entry with process
  ''' id 0. Errors are rethrown with the step trace as the message.
  ''' </summary>
  Private Sub ReativaItemWorkflow(
    itemWorkflowId As Integer)

    Dim log As New System.Text.StringBuilder

    Try

      ' Se o ItemWorkflow já estiver finalizado, iremos proceder.
      ' Caso contrário, apenas remove a data de fim do item ativo. Condição de corrida durante a finalização
      Dim itemFinalizadoInfo As Objects.ItemWorkflowFinalizado = ItemWorkflowFinalizado.GetInfo(itemWorkflowId, Nothing)
      Dim itemInfo As Objects.ItemWorkflow

      If itemFinalizadoInfo Is Nothing OrElse itemFinalizadoInfo.Id = 0 Then
        itemInfo = ItemWorkflowAtivo.GetInfo(itemWorkflowId, Nothing)
        If itemInfo IsNot Nothing AndAlso itemInfo.Id > 0 Then
          log.AppendLine("ControleItem.ReativaItemWorkflow() Remove end date")
          itemInfo.DataFim = Nothing
          ItemWorkflowAtivo.Update(itemInfo)
          Exit Sub
        End If

        Throw New Exception(String.Format("Restart Item - ItemWorkflow not found {0}!", itemWorkflowId))
      End If

      log.AppendLine("ControleItem.ReativaItemWorkflow() Start")

      log.AppendFormat("Reativando: itemWorkflowId [{0}]", itemFinalizadoInfo.Id)
      log.AppendLine()

      log.AppendLine("ControleItem.ReativaItemWorkflow() Exec wpr_RestartItemWorkflow")

      Dim cmd As New DrataVia.DataAccess.Controls.DACommand With {
        .CommandText = "wpr_RestartItemWorkflow",
        .CommandType = System.Data.CommandType.StoredProcedure
      }

      cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@ITEMWORKFLOWID", DrataVia.DataAccess.Controls.DATypes.Int))
      cmd.Parameters("@ITEMWORKFLOWID").Value = itemWorkflowId

      DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", cmd, "")

      ' No bulk restart acontece em paralelo e pede bloqueio de linha
      ' Ao voltar as informações, carrega novamente
      DrataVia.DataMapper.DBContext.ClearItemCache(GetType(Objects.ItemWorkflow), itemWorkflowId.ToString())
      itemInfo = ItemWorkflowAtivo.GetInfo(itemWorkflowId, Nothing)

      ' The stored procedure must have put the row back into the active store; if it did not, the
      ' restart is reported as failed.
      If itemInfo Is Nothing OrElse itemInfo.Id = 0 Then
        Throw New Exception(String.Format("Restart Item - Active ItemWorkflow not found {0}!", itemWorkflowId))
      End If

      log.AppendLine("ControleItem.ReativaItemWorkflow() Remove end date")

      itemInfo.DataFim = Nothing

      ItemWorkflowAtivo.Update(itemInfo)

      Domain.HistoricoItem.Create(
      itemInfo,
        String.Format(MngGlossary.GetText("msgrestart"), DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName),
      Objects.Constantes.HistoryLogLevel.INFO,
      0,
      "REATIVADO",
      DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
    )
    Catch ex As Exception

      log.AppendLine("ControleItem.ReativaItemWorkflow() Execution Error")
      log.AppendLine()
      log.AppendLine(ex.ToString)
      Throw New Exception(log.ToString)

    End Try

  End Sub

#End Region

#Region " Subprocess Redirection "

  ''' <summary>
  ''' Moves item to other subprocess
  ''' </summary>
  ''' <param name="itemProcesso">Item to be moved</param>
  ''' <param name="etapaId">Target step id</param>
  ''' <param name="subprocessId">Target subprocess id</param>
  ''' <param name="userId">User id</param>
  Public Sub MoveItemParaEtapa(itemProcesso As Objects.ItemProcesso,
                               etapaId As Integer,
                               subprocessId As Integer,
                               userId As Integer)

    Dim etapaInfoDestino = EtapaProcesso.GetInfo(etapaId, Nothing)
    Dim processoInfo = Processo.GetInfo(itemProcesso.ProcessoId)
    ' A new, empty EtapaItem is passed, so SubProcessId is the only step-item data the workflow
    ' run receives.
    Dim params As New Objects.Execucao.ItemParametro(itemProcesso, New Objects.EtapaItem, processoInfo, etapaInfoDestino)
    params.EtapaItem.SubProcessId = subprocessId

    Dim execParams As New Objects.Execucao.ExecParametros(params, Objects.Constantes.ComponenteProcesso.Etapa, etapaId, False)
    execParams.UserId = userId

    ' Only a Falha result counts as failure here; any other Retorno continues.
    If Execucao.ExecutaWF(execParams).Retorno = Objects.Execucao.RetornoExecucao.TpRetorno.Falha Then
      Throw New Exception("Error on item redirection - exec workflow returned error")
    End If

    ' Confirms the move by finding the step item for etapaId with the requested SubProcessId. If
    ' it is absent, the run is treated as failed with the same message, and no history is written.
    Dim etapaItemInfo = EtapaItem.List(itemProcesso.Id, etapaId, True, 0, False).
        Where(Function(e) e.SubProcessId = subprocessId AndAlso e.EtapaId = etapaId).
        FirstOrDefault

    If etapaItemInfo Is Nothing Then
      Throw New Exception("Error on item redirection - exec workflow returned error")
    End If

    ' Grava histórico da movimentação
    HistoricoItem.Create(
      etapaItemInfo,
      itemProcesso,
      String.Format(MngGlossary.GetText("movedstep"), etapaInfoDestino.Nome),
      Objects.Constantes.HistoryLogLevel.WARNING,
      Objects.Constantes.ComponenteProcesso.Etapa,
      etapaId,
      0,
      userId
    )

  End Sub

#End Region

  ''' <summary>
  ''' Holds one item's close job, meaning the process item and its folder path, filled by
  ''' FinalizaItemProcesso before ExecItemProcesso or ExecItemWorkflow is called. The worker thread
  ''' reads these fields, so they should not change after the Exec call.
  ''' </summary>
  Public Class ThreadController

    Public itemProcesso As Objects.ItemProcesso
    Public itemPath As String
    Public rootPath As String

    ''' <summary>
    ''' Closes one process item: it sets DataFim (DataFimExec when present, else Now), saves it,
    ''' runs wpr_CloseItemProcess, then builds statistics. It returns False on any error after
    ''' raising an event. The Finally block always hands the step trace to LogToFile, which writes
    ''' it only when file logging is on.
    ''' </summary>
    Private Function FinalizaItemProcesso() As Boolean
      Dim log As New System.Text.StringBuilder
      Try

        log.AppendLine("ControleItem.FinalizaItemProcesso() Update Metadata")
        log.AppendFormat("Finalizando: itemProcessoId [{0}] / itemWorkflowId [{1}] / processoId [{2}]]", itemProcesso.Id, itemProcesso.Item.Id, itemProcesso.ProcessoId)
        log.AppendLine()

        If itemProcesso.DataFimExec IsNot Nothing AndAlso itemProcesso.DataFimExec IsNot Nothing Then
          itemProcesso.DataFim = itemProcesso.DataFimExec
        Else
          itemProcesso.DataFim = Now
        End If

        ItemProcessoAtivo.Update(itemProcesso)

        log.AppendLine("ControleItem.FinalizaItemProcesso() Exec wpr_CloseItemProcess")

        Dim cmd As New DrataVia.DataAccess.Controls.DACommand With {
        .CommandText = "wpr_CloseItemProcess",
        .CommandType = System.Data.CommandType.StoredProcedure
      }

        cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@ITEMPROCESSID", DrataVia.DataAccess.Controls.DATypes.Int))
        cmd.Parameters("@ITEMPROCESSID").Value = itemProcesso.Id

        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", cmd, "")

        log.AppendLine("ControleItem.FinalizaItemProcesso() Calculate Statistics")
        ' The flag is True when EstatisticaEtapa.List finds no rows for this process and item, and
        ' it is passed on to MontaEstatisticas.
        Dim deleteStatistics As Boolean = EstatisticaEtapa.List(itemProcesso.ProcessoId, Nothing, Nothing, 0, itemProcesso.Id).ToList.Count = 0
        Estatistica.MontaEstatisticas(itemProcesso, deleteStatistics)

        log.AppendLine("ControleItem.FinalizaItemProcesso() Completed Successfully")
        Return True

      Catch ex As Exception

        Dim sb As New System.Text.StringBuilder

        sb.AppendLine("ControleItem.FinalizaItemProcesso() Execution Error")
        sb.AppendFormat("Item Name: {0}", itemProcesso.Item.Nome)
        sb.AppendLine()

        sb.AppendFormat(
          "Item Info: ItemProcessId [{0}] / ItemWorkflowId [{1}] / ProcessId [{2}]]",
          itemProcesso.Id,
          itemProcesso.Item.Id,
          itemProcesso.ProcessoId)

        sb.AppendLine()
        sb.AppendLine(ex.ToString)

        Monitoring.Events.Raise(
          Monitoring.EventTypes.ProcessingError,
          "WFWorkflow ItemProcess Finalization",
          sb.ToString,
          Monitoring.EventCodes.Portal,
          Nothing)

        log.AppendLine("ControleItem.FinalizaItemProcesso() Execution Error")
        log.AppendLine(ex.ToString)

        Return False

      Finally

        LogToFile(Monitoring.EventTypes.Information, "ControleItem.FinalizaItemProcesso()", log.ToString, Monitoring.EventCodes.Workflow)

      End Try

    End Function


    ''' <summary>
    ''' Closes the process item and then the workflow item, in that order. If the process item close
    ''' returns False, the thrown exception skips the date update, the workflow close and package
    ''' creation. Errors are raised as events and never rethrown.
    ''' </summary>
    Private Sub FinalizaItemWorkflow()

      Dim log As New System.Text.StringBuilder

      Try

        log.AppendLine("ControleItem.FinalizaItemWorkflow() Start CloseItemProcess")

        log.AppendFormat("Finalizando: itemProcessoId [{0}] / itemWorkflowId [{1}] / processoId [{2}]]", itemProcesso.Id, itemProcesso.Item.Id, itemProcesso.ProcessoId)
        log.AppendLine()

        If Not FinalizaItemProcesso() Then
          Throw New Exception(String.Format("Error ending ItemProcess information for {0}!", itemProcesso.Item.Id))
        End If

        log.AppendLine("ControleItem.FinalizaItemWorkflow() Atualiza a data do ItemWorkflowFinalizado")

        ' The workflow item's end date follows the same rule as the process item's, so both take
        ' DataFimExec when it is set.
        If itemProcesso.DataFimExec IsNot Nothing AndAlso itemProcesso.DataFimExec IsNot Nothing Then
          itemProcesso.Item.DataFim = itemProcesso.DataFimExec
        Else
          itemProcesso.Item.DataFim = Now
        End If

        ItemWorkflowAtivo.Update(CType(itemProcesso.Item, Objects.ItemWorkflow))
        log.AppendLine("ControleItem.FinalizaItemWorkflow() Exec wpr_CloseItemWorkflow")

        Dim cmd As New DrataVia.DataAccess.Controls.DACommand With {
        .CommandText = "wpr_CloseItemWorkflow",
        .CommandType = System.Data.CommandType.StoredProcedure
      }

        cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@ITEMWORKFLOWID", DrataVia.DataAccess.Controls.DATypes.Int))
        cmd.Parameters("@ITEMWORKFLOWID").Value = itemProcesso.Item.Id

        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", cmd, "")

        log.AppendLine("ControleItem.FinalizaItemWorkflow() Package Creation")

        ' Packaging runs only when WFWorkflow.GeraPacote is on (default False), and it uses the
        ' folder path captured before the thread started.
        If Settings.GetSetting("WFWorkflow.GeraPacote", False) Then
          Package.GeraPacote(itemProcesso.Item.Id, itemPath)
        End If

        log.AppendLine("ControleItem.FinalizaItemWorkflow() Completed Successfully")

      Catch ex As Exception

        Dim sb As New System.Text.StringBuilder

        sb.AppendLine("ControleItem.FinalizaItemWorkflow() Execution Error")
        sb.AppendFormat("Item Name: {0}", itemProcesso.Item.Nome)
        sb.AppendLine()

        sb.AppendFormat(
          "Item Info: ItemProcessId [{0}] / ItemWorkflowId [{1}] / ProcessId [{2}]]",
          itemProcesso.Id,
          itemProcesso.Item.Id,
          itemProcesso.ProcessoId)

        sb.AppendLine()
        sb.AppendLine(ex.ToString)

        Monitoring.Events.Raise(
          Monitoring.EventTypes.ProcessingError,
          "WFWorkflow ItemWorkflow Finalization",
          sb.ToString,
          Monitoring.EventCodes.Portal,
          Nothing)

        log.AppendLine("ControleItem.FinalizaItemWorkflow() Execution Error")
        log.AppendLine(ex.ToString)

      Finally
        LogToFile(Monitoring.EventTypes.Information, "ControleItem.FinalizaItemWorkflow()", log.ToString, Monitoring.EventCodes.Workflow)
      End Try

    End Sub

    ''' <summary>
    ''' A lambda wraps FinalizaItemProcesso because ThreadStart needs a Sub and the function returns
    ''' Boolean. The result is discarded in both branches, so failures surface only through events
    ''' and the log file.
    ''' </summary>
    Public Sub ExecItemProcesso(runAsync As Boolean)
      If runAsync Then
        Dim thread As New Threading.Thread(New Threading.ThreadStart(
          Sub()
            FinalizaItemProcesso()
          End Sub))
        thread.Start()
      Else
        FinalizaItemProcesso()
      End If
    End Sub

    ''' <summary>
    ''' The new thread is started without a join, so in async mode the caller returns before the
    ''' close is done.
    ''' </summary>
    Public Sub ExecItemWorkflow(runAsync As Boolean)
      If runAsync Then
        Dim thread As New Threading.Thread(New Threading.ThreadStart(AddressOf FinalizaItemWorkflow))
        thread.Start()
      Else
        FinalizaItemWorkflow()
      End If
    End Sub

  End Class

End Module

End Namespace
