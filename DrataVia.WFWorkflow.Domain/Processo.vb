' Reads, lists, counts, creates, updates and removes process records through DBContext, and builds
' per-user process lists and configuration inventories on top of those reads. Single-record reads
' use the application cache and hand back a new empty Processo instead of Nothing when a record is
' missing or flagged Deleted, so callers test Id or Nome rather than Nothing. Create and Update
' share one order of steps: normalize Nome, settle Gestores and copy them onto the initial step,
' fill Alias, persist, then clear cache. Delete chooses between a soft delete and Purge depending
' on whether item processes still reference the record.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Public Module Processo

#Region " Get/Update data Methods "

    ''' <summary>
    ''' Reads by numeric id from the application cache; Alias is filled from Nome before the Deleted
    ''' test, so a deleted record gets its Alias set even though an empty Processo is returned in
    ''' its place.
    ''' </summary>
    Public Function GetInfo(itemId As Int32) As DrataVia.WFWorkflow.Objects.Processo
        Dim Processo As DrataVia.WFWorkflow.Objects.Processo
        Processo = DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Processo)( _
                        itemId _
                        , Nothing _
                        , Nothing _
                        , Library.CacheManagement.CacheType.Application _
                       )

        If Processo Is Nothing Then Return New DrataVia.WFWorkflow.Objects.Processo
        If String.IsNullOrWhiteSpace(Processo.Alias) Then Processo.Alias = Library.Text.ClearString(Processo.Nome)
        If Processo.Deleted Then Return New DrataVia.WFWorkflow.Objects.Processo
        Return Processo
    End Function
	
	''' <summary>
	''' Searches in two passes: first for an active record with this Identifier, then for any record
	''' with it, so an active match wins when several share the identifier.
	''' </summary>
	Public Function GetInfobyGuid(itemGuid As String) As DrataVia.WFWorkflow.Objects.Processo
        Dim item As DrataVia.WFWorkflow.Objects.Processo
        item = DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.Processo) _
            (New Collections.Generic.Dictionary(Of String, String) From {{"Identifier", itemGuid}, {"Ativo", True}} _
             , Nothing _
             , Nothing _
             , Library.CacheManagement.CacheType.Application _
            )
			
        ' The fallback has no Ativo condition, so an inactive record is returned when no active
        ' one exists.
        If item Is Nothing Then
            item = DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.Processo) _
                    ("Identifier", itemGuid _
                     , Nothing _
                     , Nothing _
                     , Library.CacheManagement.CacheType.Application _
                )			
            If item Is Nothing Then item = New DrataVia.WFWorkflow.Objects.Processo
        End If			

        If String.IsNullOrWhiteSpace(item.Alias) Then item.Alias = Library.Text.ClearString(item.Nome)
        If item.Deleted Then Return New DrataVia.WFWorkflow.Objects.Processo
        Return item

    End Function

    ''' <summary>
    ''' Soft-deletes (Deleted = True through Update) while item processes still reference the
    ''' process, so those items keep a valid parent; only a process with no items is physically
    ''' removed through Purge.
    ''' </summary>
    Public Sub Delete(itemId As Int32)

        ' Same ItemProcess query that DeleteItensProcesso runs, so "has items" here means exactly
        ' the set Purge would delete.
        Dim processoItems = Domain.ItemProcess.List(0, itemId, -1, "")
        If processoItems IsNot Nothing AndAlso processoItems.Count > 0 Then
            Dim itemInfo = GetInfo(itemId)
            itemInfo.Deleted = True
            Update(itemInfo)
            ClearCache()
            Return
        End If

        Purge(itemId)

    End Sub

    ''' <summary>
    ''' Removes dependent item processes before the process row itself, then clears cache; calling
    ''' it on a process with items deletes those items too.
    ''' </summary>
    Public Sub Purge(itemId As Int32)

        Dim processoItems = Domain.ItemProcess.List(0, itemId, -1, "")
        DeleteItensProcesso(itemId)
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.Processo)(itemId.ToString(), String.Empty, False)
        ClearCache()

    End Sub

    ''' <summary>
    ''' Deletes item processes one at a time through ItemProcess.Delete rather than with a bulk
    ''' statement.
    ''' </summary>
    Private Sub DeleteItensProcesso(processoId As Int32)

        Dim itens = ItemProcess.List(0, processoId, -1, "")
        For i = 0 To itens.Count - 1
            ItemProcess.Delete(itens(i).Id)
        Next

    End Sub

    ''' <summary>
    ''' Returns every non-deleted process sorted by Nome ascending, with no paging (0, 0) and no
    ''' cache.
    ''' </summary>
    Public Function List(Optional areaId As Integer = 0, Optional somenteAtivos As Boolean = False) As Collections.Generic.IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo)

        Dim filter As FilterItem = DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Deleted", IListFilter.CompareType.Equals, False, True))
        ' A positive areaId also admits records with AreaId -1; for areaId 5 the filter becomes
        ' AreaId IN (5, -1). Zero or negative areaId adds no area condition at all.
        If areaId > 0 Then
            Dim areaIds As New ArrayList From {areaId}
            If areaId <> -1 Then
                areaIds.Add(-1)
            End If
            filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateInFilter("AreaId", areaIds, False)))
        End If
        If somenteAtivos Then filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Ativo", IListFilter.CompareType.Equals, True, True)))

        Dim I As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo) = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Processo) _
                    (DataMapper.Sort.CreateSortList("Nome", True) _
                     , filter _
                     , Nothing, 0, 0 _
                     , Nothing, True, Library.CacheManagement.CacheType.None _
                    )

        Return I

    End Function

    ''' <summary>
    ''' Paged variant: matches AreaId exactly, with no -1 extension, and always excludes the record
    ''' with Id 1, so its results differ from the other List overload for the same area.
    ''' </summary>
    Public Function List(areaId As Integer, sortField As String, ascending As Boolean, maximumRows As Integer, startRowIndex As Integer, Optional itemname As String = Nothing) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo)
        Dim filter As FilterItem = DataMapper.Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equals, areaId, True))
        filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Deleted", IListFilter.CompareType.Equals, False, True)))
        filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Id", IListFilter.CompareType.NotEqual, 1, True)))

        If Not String.IsNullOrWhiteSpace(itemname) Then
            ' Substring match on Nome; itemname "comp" becomes the pattern "%comp%".
            filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Nome", IListFilter.CompareType.Like, String.Format("%{0}%", itemname), True)))
        End If

        Dim I As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo) = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Processo) _
                    (Sort.CreateSortList(sortField, ascending) _
                     , filter _
                     , Nothing, maximumRows, startRowIndex _
                     , Nothing, True, Library.CacheManagement.CacheType.None _
                    )

        Return I

    End Function

    ''' <summary>
    ''' Counts with the same Deleted, AreaId and Id &lt;&gt; 1 conditions as the paged List, so it
    ''' can size that list's pages; the sentinel -100 drops the area condition entirely.
    ''' </summary>
    Public Function ListCount(areaId As Integer, Optional somenteAtivos As Boolean = False) As Integer

        Dim filter As FilterItem = DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Deleted", IListFilter.CompareType.Equals, False, True))
        If areaId <> -100 Then filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equals, areaId, True)))
        filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Id", IListFilter.CompareType.NotEqual, 1, True)))
        If somenteAtivos Then filter.AndFilter.Add(DataMapper.Filter.CreateFilter(Expressions.CreateFilter("Ativo", IListFilter.CompareType.Equals, True, True)))

        Return DBContext.CountItems(Of DrataVia.WFWorkflow.Objects.Processo)(filter, True, Library.CacheManagement.CacheType.None)

    End Function

    ''' <summary>
    ''' Passes -100 so every area is counted.
    ''' </summary>
    Public Function ListCount(Optional somenteAtivos As Boolean = False) As Integer
        Return ListCount(-100, somenteAtivos)
    End Function

    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.Processo) As Int32
        Return Create(itemInfo, False)
    End Function

    ''' <summary>
    ''' Runs ClearNames and VerificaGestor before Alias is derived, so Alias is built from the
    ''' cleaned name and the initial step receives the final Gestores before the insert.
    ''' </summary>
    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.Processo, isActiveButtonClick As Boolean) As Int32

        ClearNames(itemInfo)
        VerificaGestor(itemInfo)

        If String.IsNullOrWhiteSpace(itemInfo.Alias) Then itemInfo.Alias = Library.Text.ClearString(itemInfo.Nome)
        itemInfo.Criacao = Now
        itemInfo.Alteracao = Now

        ' Creator and editor default to the current user only when the caller left them at 0.
        Try
            Dim curUserId = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
            If itemInfo.UsuCriador = 0 Then itemInfo.UsuCriador = curUserId
            If itemInfo.UsuAlterador = 0 Then itemInfo.UsuAlterador = curUserId
        Finally
            DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.Processo)(itemInfo, Nothing)

            ' ADD MAP VIEW -- for grid monitor!
            ProcessGPSView.AddMapView(itemInfo.Id)
        End Try

        ClearCache()

        Return itemInfo.Id

    End Function


    Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Processo)
        Update(ItemInfo, False)
    End Sub

    ''' <summary>
    ''' Triggers the activation work (restore point and FixProcessData) either when
    ''' isActiveButtonClick is True or when the stored record was inactive and the incoming one is
    ''' active. Example: stored Ativo False, incoming Ativo True, flag False gives wasInactive True
    ''' and the activation runs.
    ''' </summary>
    Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Processo, isActiveButtonClick As Boolean)

        ClearNames(ItemInfo)

        Dim wasInactive As Boolean = False
        ' Must run before UpdateItem, because afterwards the stored status would already reflect
        ' the new Ativo value.
        If Not isActiveButtonClick Then wasInactive = IsInactive(ItemInfo.Id)

        VerificaGestor(ItemInfo)

        If String.IsNullOrWhiteSpace(ItemInfo.Alias) Then ItemInfo.Alias = Library.Text.ClearString(ItemInfo.Nome)
        ' Ativacao is restamped on every save of an active process, not only on the
        ' inactive-to-active transition.
        If ItemInfo.Ativo Then ItemInfo.Ativacao = Now

        DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.Processo)(ItemInfo, Nothing)

        If isActiveButtonClick OrElse (wasInactive AndAlso ItemInfo.Ativo) Then
            Restore.CreateRestorePoint(ItemInfo.Id, "ACTIVATION")
            Export.FixProcessData(ItemInfo.Id)
        End If

        ClearCache()

    End Sub

    ''' <summary>
    ''' Normalizes Nome through Tools.Dados.ClearNameValues before any Alias is derived from it.
    ''' </summary>
    Private Sub ClearNames(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Processo)

        ItemInfo.Nome = DrataVia.WFWorkflow.Domain.Tools.Dados.ClearNameValues(ItemInfo.Nome)

    End Sub

    ''' <summary>
    ''' Reads ProcessStatus with the same id and no cache so it sees the stored state; a missing
    ''' status returns False, so an absent record never counts as a reactivation.
    ''' </summary>
    Private Function IsInactive(processId As Int32) As Boolean
        Dim currentProcess As DrataVia.WFWorkflow.Objects.ProcessStatus = DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ProcessStatus) _
                (processId _
                 , Nothing _
                 , Nothing _
                 , Library.CacheManagement.CacheType.None _
                )
        If currentProcess Is Nothing Then Return False
        Return Not currentProcess.Ativo

    End Function

    ''' <summary>
    ''' Blank Gestores default to the current ValdaRex user, e.g. user 42 gives "u42;". The initial
    ''' step is then written only when its Gestores differ, and that write happens before the
    ''' process itself is saved.
    ''' </summary>
    Private Sub VerificaGestor(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Processo)
        If String.IsNullOrWhiteSpace(ItemInfo.Gestores) AndAlso
           DrataVia.ValdaRex.Management.Settings.CurrentUser IsNot Nothing AndAlso
            DrataVia.ValdaRex.Management.Settings.CurrentUser.Id > 0 _
        Then ItemInfo.Gestores = String.Format("u{0};", DrataVia.ValdaRex.Management.Settings.CurrentUser.Id)

        ' ---- Change managers of Initial Step ----
        If ItemInfo.EtaInicial > 0 Then
            Dim step1 = Domain.EtapaProcesso.GetInfo(ItemInfo.EtaInicial, Nothing)
            If step1 IsNot Nothing Then
                If step1.Gestores <> ItemInfo.Gestores Then
                    step1.Gestores = ItemInfo.Gestores
                    Domain.EtapaProcesso.Update(step1)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Produces one key per configuration element, a three-letter type prefix plus Id. Decisions
    ''' follow their own step, so step 7 with decisions 3 and 4 yields "ETA7", "DEC3", "DEC4".
    ''' </summary>
    Public Function ListConfigurationItems(processoId As Integer) As List(Of String)

        Dim configurationItems As New List(Of String)

        ' ---- Atalhos ----'

        For Each ata In DrataVia.WFWorkflow.Domain.Atalho.List(processoId)
            configurationItems.Add("ATA" & ata.Id.ToString())
        Next

        ' ---- Atividades ----'

        For Each atv In DrataVia.WFWorkflow.Domain.Atividade.List(processoId, "", "", Nothing)
            configurationItems.Add("ATV" & atv.Id.ToString())
        Next

        ' ---- Etapas e Ações ----'
        For Each eta In DrataVia.WFWorkflow.Domain.EtapaProcesso.List(processoId, Nothing)
            configurationItems.Add("ETA" & eta.Id.ToString())
            For Each dec In DrataVia.WFWorkflow.Domain.Decisao.List(eta.Id)
                configurationItems.Add("DEC" & dec.Id.ToString())
            Next
        Next

        ' ---- Eventos ----'

        For Each eve In DrataVia.WFWorkflow.Domain.Evento.List(processoId, 0, Nothing, 0, Nothing)
            configurationItems.Add("EVE" & eve.Id.ToString())
        Next

        ' ---- Observadores ----'

        For Each obs In DrataVia.WFWorkflow.Domain.Observador.List(processoId)
            configurationItems.Add("OBS" & obs.Id.ToString())
        Next

        ' ---- Entradas ----'

        For Each ent In DrataVia.WFWorkflow.Domain.PontoEntrada.List(processoId, 0)
            configurationItems.Add("ENT" & ent.Id.ToString())
        Next

        Return configurationItems

    End Function

    ''' <summary>
    ''' Same keys and order as ListConfigurationItems, mapped to the objects; Dictionary.Add throws
    ''' ArgumentException if any prefix plus Id pair occurs twice.
    ''' </summary>
    Public Function ListConfigurationObjects(ProcessoId As Integer) As Dictionary(Of String, Object)

        Dim items As New Dictionary(Of String, Object)

        ' ---- Atalhos ----'

        For Each ata In DrataVia.WFWorkflow.Domain.Atalho.List(ProcessoId)
            items.Add("ATA" & ata.Id.ToString(), ata)
        Next

        ' ---- Atividades ----'

        For Each atv In DrataVia.WFWorkflow.Domain.Atividade.List(ProcessoId, "", "", Nothing)
            items.Add("ATV" & atv.Id.ToString(), atv)
        Next

        ' ---- Etapas e Ações ----'
        For Each eta In DrataVia.WFWorkflow.Domain.EtapaProcesso.List(ProcessoId, Nothing)
            items.Add("ETA" & eta.Id.ToString(), eta)
            For Each dec In DrataVia.WFWorkflow.Domain.Decisao.List(eta.Id)
                items.Add("DEC" & dec.Id.ToString(), dec)
            Next
        Next

        ' ---- Eventos ----'

        For Each eve In DrataVia.WFWorkflow.Domain.Evento.List(ProcessoId, 0, Nothing, 0, Nothing)
            items.Add("EVE" & eve.Id.ToString(), eve)
        Next

        ' ---- Observadores ----'

        For Each obs In DrataVia.WFWorkflow.Domain.Observador.List(ProcessoId)
            items.Add("OBS" & obs.Id.ToString(), obs)
        Next

        ' ---- Entradas ----'

        For Each ent In DrataVia.WFWorkflow.Domain.PontoEntrada.List(ProcessoId, 0)
            items.Add("ENT" & ent.Id.ToString(), ent)
        Next

        Return items

    End Function

    ''' <summary>
    ''' Caches per user and hidden flag, e.g. user 12 with hidden steps gives
    ''' "PROCUSR.User.12.True". A process is kept when it is active and not deleted and its initial
    ''' step passes TestaEtapaInicial. ToArray fixes the result before it is cached.
    ''' </summary>
    Public Function ListProcessosUser(userId As Int32, includeHidden As Boolean) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo)

        Dim processos As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo)
        Dim cacheKey As String = String.Format("PROCUSR.User.{0}.{1}", userId, includeHidden.ToString())
        processos = Library.CacheManagement.GetFromCache(cacheKey)
        If processos Is Nothing Then

            processos = List(0, True).Select(Function(p) p) _
                              .Where(Function(p) TestaEtapaInicial(p.EtaInicial, userId, includeHidden)) _
                              .ToArray()
            Library.CacheManagement.SaveToCache(cacheKey, processos)

        End If
        Return processos

    End Function

    ''' <summary>
    ''' Collects non-deleted processes with Id above 1 whose Gestores include the user's roles. With
    ''' incluirEtapas, it also adds processes in which the user manages some step. The result is
    ''' cached under a key built from all three arguments.
    ''' </summary>
    Public Function ListProcessosGerenciados(userId As Int32, somenteAtivos As Boolean, incluirEtapas As Boolean) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo)

        Dim processos As List(Of DrataVia.WFWorkflow.Objects.Processo)
        Dim cacheKey As String = String.Format("ProcessoGerenciado.{0}.{1}.{2}", userId, somenteAtivos.ToString(), incluirEtapas.ToString())
        processos = Library.CacheManagement.GetFromCache(cacheKey)

        If processos Is Nothing Then

            processos = List(0, somenteAtivos) _
                            .Where(Function(p) p.Id > 1 AndAlso AccessManagement.Security.IsUserInRoles(userId, p.Gestores)) _
                            .Select(Function(p) p) _
                            .ToList()

            If incluirEtapas Then
                Dim etapas = EtapaProcesso.List().Where(Function(e) e.ProcessoId > 1 AndAlso AccessManagement.Security.IsUserInRoles(userId, e.Gestores)).Select(Function(e) e).ToList()
                ' Verifica se o processo da etapa já está na lista
                For Each eta In etapas
                    ' Skips a step whose process is already listed, so each process appears once
                    ' even when the user manages several of its steps.
                    If Not processos.Where(Function(p) p.Id = eta.ProcessoId).Any() Then
                        Dim proc = GetInfo(eta.ProcessoId)
                        ' GetInfo returns an empty Processo for missing or deleted records, so the
                        ' Nome and Id <> 0 tests drop those; somenteAtivos is applied again here
                        ' because these processes did not pass through List's Ativo filter.
                        If proc.Nome IsNot Nothing AndAlso proc.Id <> 0 AndAlso (Not somenteAtivos OrElse proc.Ativo) Then processos.Add(proc)
                    End If
                Next
            End If


            Library.CacheManagement.SaveToCache(cacheKey, processos)

        End If
        Return processos

    End Function

    ''' <summary>
    ''' A missing step yields False; hidden steps count only when includeHidden is True; otherwise
    ''' the decision rests on Acesso.TestaAcesso with the step's Acesso value.
    ''' </summary>
    Private Function TestaEtapaInicial(etapaId As Int32, userId As Int32, includeHidden As Boolean) As Boolean

        Dim etapa = Domain.EtapaProcesso.GetInfo(etapaId, Nothing)
        If etapa Is Nothing Then Return False
        If etapa.Hidden AndAlso Not includeHidden Then Return False
        Return DrataVia.WFWorkflow.Domain.Tools.Acesso.TestaAcesso(userId, etapa.Acesso)

    End Function

    ''' <summary>
    ''' Uses the "PROCUSR" prefix that ListProcessosUser builds its cache keys with.
    ''' </summary>
    Private Sub ClearCache()
        Library.CacheManagement.ClearAllCache("PROCUSR")
    End Sub

    ''' <summary>
    ''' True when any step of the process has ContinuousExec set. The answer, False included, is
    ''' cached per process under its own key, so later calls skip the step query.
    ''' </summary>
    Public Function HasChainedSteps(processId As Integer) As Boolean

        Dim key As String = String.Format("LORVAVEX.PROCESS.CHAINEDSTEPS.{0}", processId)
        ' Reads the cache twice, once to test for presence and once to convert the value with
        ' CBool.
        If Library.CacheManagement.GetFromCache(key) IsNot Nothing Then Return CBool(Library.CacheManagement.GetFromCache(key))

        Dim etapas = EtapaProcesso.List(processId, Nothing)
        Dim result As Boolean = False

        If etapas IsNot Nothing AndAlso etapas.Count > 0 Then _
            result = etapas.Where(Function(p) p.ContinuousExec).Select(Function(p) p).Any()

        Library.CacheManagement.SaveToCache(key, result)
        Return result

    End Function

#End Region

End Module
