' Reads, writes and links the subprocess records of an item process, which are kept in an active
' type (ItemSubprocess) and a finished type (ItemSubprocessFinished). Records with ActivityId 0
' get it resolved from their semicolon-separated Antecessors text. UpdateAllAntecessors and
' GetActive both do this through UpdateExecInfo. When several activities are listed,
' UpdateExecInfo calls UpdateSubprocessParents, which climbs the nesting using history lists that
' PrepareLists stores in module fields. The remaining functions follow ParentSubprocessId links to
' collect ancestors, descendants and siblings, and format step names.
Imports System.Web
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DBContext
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Filter

Public Module ItemSubProcess

  ''' <summary>
  ''' List containing all historic records for which Item was started
  ''' </summary>
  ''' <remarks>Works as a prework/cache so there is no need to retrieve all 
  ''' history records every time</remarks>
  Private impStartersList As IEnumerable(Of IWHistorico)

  ''' <summary>
  ''' List containing all historic records for which the Item was called
  ''' </summary>
  ''' <remarks>Works as a prework/cache so there is no need to retrieve all 
  ''' history records every time</remarks>
  Private impCallersList As IEnumerable(Of IWHistorico)

  ''' <summary>
  ''' Var that store the Process Info
  ''' </summary>
  Private impProcessInfo As IWItemProcesso = Nothing

  ''' <summary>
  ''' Guards the three module fields, which PrepareLists overwrites on every call. Any code that
  ''' reads impStartersList or impCallersList must hold this lock across both the rebuild and the
  ''' use.
  ''' </summary>
  Private ReadOnly impListsLock As New Object

  ''' <summary>
  ''' Update all than dont have activityid set to informations a subprocess writed on antecessors fields
  ''' </summary>
  ''' <param name="itemLevel">Item Execution level for use that only process records with this level</param>
  Public Function UpdateAllAntecessors(ByVal itemLevel As Integer) As Integer

    ' Read with the Null cache type, so the rows reflect the table at call time rather than a
    ' cached copy.
    Dim listSubprocess = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)(Cache:=Library.CacheManagement.CacheType.Null)

    Dim active = From s In listSubprocess Where s.ActivityId = 0 AndAlso Not String.IsNullOrWhiteSpace(s.Antecessors) Select s

    ' Returns 0 early when no row has ActivityId 0 and non-blank Antecessors. Otherwise the loop
    ' below applies the same filter again.
    If Not active.Select(Function(s) s).Any Then Return 0
    Dim cont As Integer = 0

    ' Ordering by ItemProcessId keeps rows of one item process together. The count is of rows
    ' actually saved.
    For Each i In From s In listSubprocess Where s.ActivityId = 0 AndAlso Not String.IsNullOrWhiteSpace(s.Antecessors) Select s Order By s.ItemProcessId
      ' UpdateExecInfo returns False and saves nothing when no activity id can be read or the
      ' number of distinct ids differs from itemLevel. Such rows are not counted.
      If UpdateExecInfo(i, itemLevel) Then
        cont += 1
      End If
    Next
    Return cont

  End Function

  ''' <summary>
  ''' Fetches an active subprocess without cache. While its ActivityId is still 0, it tries to
  ''' resolve and save it from Antecessors with no level restriction. The same object is returned,
  ''' so callers see any ActivityId and ParentSubprocessId filled in here.
  ''' </summary>
  Public Function GetActive(ByVal itemId As Integer) As DrataVia.WFWorkflow.Objects.ItemSubprocess

    Dim retorno As DrataVia.WFWorkflow.Objects.ItemSubprocess = DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)(itemId, Cache:=Library.CacheManagement.CacheType.Null)
    If retorno IsNot Nothing AndAlso retorno.ActivityId = 0 Then
      UpdateExecInfo(retorno)
    End If

    Return retorno

  End Function

  ''' <summary>
  ''' Parses Antecessors into distinct non-zero activity ids, in order of first appearance. The last
  ''' id becomes the record's ActivityId, and any earlier ids are handed to UpdateSubprocessParents
  ''' for the enclosing levels. Returns True only when the record was saved.
  ''' </summary>
  Private Function UpdateExecInfo(ByRef itemInfo As DrataVia.WFWorkflow.Objects.ItemSubprocess,
                         Optional ByVal itemlevel As Integer = -1) As Boolean

    If String.IsNullOrWhiteSpace(itemInfo.Antecessors) Then Return False
    Dim Lista As New List(Of String)

    ' Entries are separated by ';'. Blank pieces, such as the one after a trailing ';', are
    ' skipped below.
    Lista.AddRange(itemInfo.Antecessors.Split(";"c))

    Dim activityLista As New List(Of Integer)
    For Each antec As String In Lista
      If String.IsNullOrWhiteSpace(antec) Then Continue For
      Dim activityId As Integer = 0

      If Not antec.Contains("þ") Then
        ' A plain entry takes its activity id from the text before its first '|'. For example,
        ' "12|abc" gives 12.
        activityId = CInt(antec.Substring(0, antec.IndexOf("|")))
      Else
        'quando éformato de subprocesso
        'activityid|!subprocessid!|!activityid!þmodulename|processname,itemid(!department!>!unit!>!user!)
        Dim info As New List(Of String)
        info.AddRange(antec.Split("þ"c))
        ' A 'þ'-separated entry needs at least three parts to be used. Its first part is converted
        ' to the activity id.
        If info.Count < 3 Then Continue For
        activityId = CInt(info(0))
      End If
      ' Zero ids and repeats are dropped. The order is kept because the position in the list
      ' decides the nesting level.
      If activityId <> 0 AndAlso Not activityLista.Contains(activityId) Then
        activityLista.Add(activityId)
      End If
    Next
    'quando é subprocesso esperado que seja apenas 1 activity

    If itemlevel <> -1 AndAlso itemlevel <> activityLista.Count Then Return False
    ' This check comes after the itemlevel comparison. With itemlevel -1 the level is not checked,
    ' but an empty list still returns False.
    If activityLista.Count = 0 Then Return False

    ' For example, "4|a;9|b;15|c" gives [4, 9, 15]. ActivityId becomes 15, and [4, 9] are assigned
    ' to the parent chain.
    If activityLista.Count = 1 Then
      itemInfo.ActivityId = activityLista(0)
    Else
      itemInfo.ActivityId = activityLista(activityLista.Count - 1)
      ' The list is modified by the callee, which removes ids as it assigns them.
      UpdateSubprocessParents(itemInfo, activityLista)
    End If

    'gravar info
    Update(itemInfo)

    Return True

  End Function

  ''' <summary>
  ''' Loads the item process, its process activities and its history, from the finished or the
  ''' active history depending on Finalizado. It keeps the subprocess-type history entries whose
  ''' AcaoId belongs to the first module as starters and those belonging to the second module as
  ''' callers.
  ''' </summary>
  Private Sub PrepareLists(ByVal itemInfo As DrataVia.WFWorkflow.Objects.ItemSubprocess)
    impProcessInfo = ItemProcess.GetInfo(itemInfo.ItemProcessId)

    Dim listActivity = Atividade.List(impProcessInfo.ProcessoId)

    ' Both modules are looked up by fixed GUIDs. Only activities whose ModuloId matches each
    ' module feed the two filters.
    Dim itensubprocessmod = Modulo.GetInfobyGuid("E673CA71-CA02-48F4-9FAF-701B880E39E2")
    Dim falacausamod = Modulo.GetInfobyGuid("1D6755CE-6FDB-423F-9DB4-897662DA1BD5")

    Dim itemSubprocessActivities = From a In listActivity
                                   Where a.ModuloId = itensubprocessmod.Id Select a.Id

    Dim falacausaActivities = From a In listActivity
                              Where a.ModuloId = falacausamod.Id Select a.Id

    Dim history As IEnumerable(Of IWHistorico)
    If impProcessInfo.Finalizado Then
      history = HistoricoFinalizado.List(impProcessInfo.Item.Id, , , , impProcessInfo.ProcessoId)
    Else
      history = HistoricoItem.List(impProcessInfo.Item.Id, , , , impProcessInfo.ProcessoId)
    End If

    'montar lista de inicializadores de subprocesso
    impStartersList = (From h In history
                      Where h.TipoAcao = Constantes.ComponenteProcesso.empItemSubprocesso AndAlso
                            itemSubprocessActivities.Contains(h.AcaoId) Select h).ToList()

    'montar lista de inicializadores de item falacausa
    impCallersList = (From h In history
                      Where h.TipoAcao = Constantes.ComponenteProcesso.empItemSubprocesso AndAlso
                            falacausaActivities.Contains(h.AcaoId) Select h).ToList()
  End Sub

  ''' <summary>
  ''' Walks from itemInfo up through its enclosing subprocesses. At each level, the starter history
  ''' entry of the current subprocess leads to the closest earlier caller entry, and that entry's
  ''' SubProcessId is taken as the parent. The parent then gets the next remaining activity id,
  ''' taken from the end of the list.
  ''' </summary>
  Private Sub UpdateSubprocessParents(ByRef itemInfo As DrataVia.WFWorkflow.Objects.ItemSubprocess,
                                      ByVal activityIds As List(Of Integer))

    ' The lists are module-level, shared by every caller in the process. They are rebuilt on
    ' every call and used under a lock.
    SyncLock impListsLock
    PrepareLists(itemInfo)

    Dim activeSubprocess As DrataVia.WFWorkflow.Objects.ItemSubprocess = Nothing
    Dim actId As Integer

    ' Removes the id already given to itemInfo. Ids are distinct, so only that one is removed,
    ' leaving one id per outer level.
    activityIds.Remove(itemInfo.ActivityId)
    activeSubprocess = itemInfo
    '\\ O loop tem sempre uma atividade a menos que a quantidade de níveis
    While activityIds.Count > 0
      ' Takes the innermost remaining id. With [4, 9], the direct parent gets 9 and the
      ' grandparent gets 4.
      actId = activityIds(activityIds.Count - 1)

      ' This is the history entry that started the current subprocess. Without one the chain
      ' cannot be followed, so the walk stops.
      Dim h1 = (From h In impStartersList Where h.SubProcessId = activeSubprocess.Id Select h).FirstOrDefault()
      If h1 Is Nothing Then Exit While

      ' Among caller entries older than the starter that ran the current subprocess's activity,
      ' the one with the highest Id is picked, which is the most recent before the start.
      Dim h2 = (From c In impCallersList Where c.Id < h1.Id And
                c.AcaoId = activeSubprocess.ActivityId Select c Order By c.Id).LastOrDefault()

      ' A SubProcessId of Nothing is 0 for an Integer, so a caller outside any subprocess ends the
      ' walk.
      If h2 Is Nothing OrElse h2.SubProcessId = Nothing Then
        Exit While
      Else
        If activeSubprocess IsNot Nothing Then
          If activeSubprocess.Id = itemInfo.Id Then
            ' When the current subprocess is itemInfo itself, the parent is also set on the ByRef
            ' argument that UpdateExecInfo saves afterwards.
            itemInfo.ParentSubprocessId = h2.SubProcessId
          End If
          activeSubprocess.ParentSubprocessId = h2.SubProcessId
          Update(activeSubprocess)
        End If
      End If

      ' GetActive may itself resolve and save the parent's ActivityId from its own Antecessors. In
      ' that case it is no longer 0, and the walk stops without assigning actId.
      activeSubprocess = GetActive(h2.SubProcessId)
      If activeSubprocess Is Nothing OrElse
         activeSubprocess.ActivityId <> 0 Then
        Exit While
      Else
        activeSubprocess.ActivityId = actId
        Update(activeSubprocess)
        ' Each pass either exits or removes one id, so the loop ends after at most as many passes
        ' as there are ids.
        activityIds.Remove(actId)
      End If

    End While
    End SyncLock

  End Sub

  ''' <summary>
  ''' Finished records are read with the long-time cache.
  ''' </summary>
  Public Function GetFinished(ByVal itemId As Integer) As IWSubprocess
    Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)(itemId, Cache:=Library.CacheManagement.CacheType.LongTime)
  End Function

  ''' <summary>
  ''' Looks in the active type first, without cache, and falls back to the finished type, with
  ''' cache. Returns Nothing when neither has the id.
  ''' </summary>
  Public Function GetInfo(ByVal itemId As Integer) As IWSubprocess
    Dim retorno As IWSubprocess = DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)(itemId, Cache:=Library.CacheManagement.CacheType.Null)
    If retorno IsNot Nothing Then
      Return retorno
    End If
    Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)(itemId, Cache:=Library.CacheManagement.CacheType.LongTime)

  End Function

  ''' <summary>
  ''' Removes the id from both types, because the caller is not required to know whether the
  ''' subprocess has finished.
  ''' </summary>
  Public Sub Delete(ByVal itemId As Integer)
    DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)(itemId.ToString, String.Empty, False)
    DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)(itemId.ToString, String.Empty, False)
  End Sub


  ''' <summary>
  ''' List all sub-processes of a specific item
  ''' </summary>
  ''' <param name="itemProcessId">the item identifier</param>
  ''' <returns>List of items</returns>
  Public Function ListActive(ByVal itemProcessId As Integer) As IEnumerable(Of IWSubprocess)
    Dim filter1 As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessId", IListFilter.CompareType.Equals, itemProcessId))
    Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)(ListFilter:=filter1)
  End Function
  ''' <summary>
  ''' List all sub-processes of a specific item
  ''' </summary>
  ''' <param name="itemProcessId">the item identifier</param>
  ''' <returns>List of items</returns>
  Public Function ListFinished(ByVal itemProcessId As Integer) As IEnumerable(Of IWSubprocess)
    Dim filter1 As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessId", IListFilter.CompareType.Equals, itemProcessId))
    Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)(ListFilter:=filter1)
  End Function

  ''' <summary>
  ''' Returns the records of one item process and scope. The type is chosen by whether the item
  ''' process is Finalizado.
  ''' </summary>
  Public Function ListAllByScope(ByVal itemProcessId As Integer, ByVal scope As String) As IEnumerable(Of IWSubprocess)
    Dim itemInfo As IWItemProcesso = ItemProcess.GetInfo(itemProcessId)

    Dim filter1 As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessId", IListFilter.CompareType.Equals, itemProcessId))
    filter1.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Scope", IListFilter.CompareType.Equals, scope)))
    If itemInfo.Finalizado Then
      Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)(ListFilter:=filter1)
    Else
      Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)(ListFilter:=filter1)
    End If

  End Function
  Public Function ListScopeExecutionStatus(ByVal itemProcessId As Integer, ByVal scope As String) _
             As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemSubprocessStatus)

    Dim filter1 As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessId", IListFilter.CompareType.Equals, itemProcessId))
    filter1.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Scope", IListFilter.CompareType.Equals, scope)))
    Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemSubprocessStatus)(ListFilter:=filter1)

  End Function

  ''' <summary>
  ''' The exact runtime type is compared, so anything that is not exactly ItemSubprocess is cast and
  ''' added as ItemSubprocessFinished. The Id is read from the object after the add and returned.
  ''' </summary>
  Public Function Create(ByRef ItemInfo As IWSubprocess) As Integer
    If ItemInfo.GetType Is GetType(DrataVia.WFWorkflow.Objects.ItemSubprocess) Then
      Dim newActive As DrataVia.WFWorkflow.Objects.ItemSubprocess = CType(ItemInfo, DrataVia.WFWorkflow.Objects.ItemSubprocess)
      DBContext.AddItem(newActive)
      ItemInfo = newActive
    Else
      Dim newFinished As DrataVia.WFWorkflow.Objects.ItemSubprocessFinished = CType(ItemInfo, DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)
      DBContext.AddItem(newFinished)
      ItemInfo = newFinished
    End If
    Return ItemInfo.Id
  End Function

  Public Sub Update(ByVal ItemInfo As IWSubprocess)
    If ItemInfo.GetType Is GetType(DrataVia.WFWorkflow.Objects.ItemSubprocess) Then
      DBContext.UpdateItem(CType(ItemInfo, DrataVia.WFWorkflow.Objects.ItemSubprocess))
    Else
      DBContext.UpdateItem(CType(ItemInfo, DrataVia.WFWorkflow.Objects.ItemSubprocessFinished))
    End If
  End Sub

  ''' <summary>
  ''' An empty sequence does nothing. The first element's exact type decides which type the whole
  ''' sequence is cast to and bulk-updated as.
  ''' </summary>
  Public Sub BatchUpdate(ByVal allItems As IEnumerable(Of IWSubprocess))
    If Not allItems.Any Then Exit Sub
    If allItems(0).GetType Is GetType(DrataVia.WFWorkflow.Objects.ItemSubprocess) Then
      DBContext.BulkUpdate(CType(allItems, IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemSubprocess)))
    Else
      DBContext.BulkUpdate(CType(allItems, IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemSubprocessFinished)))
    End If

  End Sub

  ''' <summary>
  ''' Ids below 1 return the step name unchanged. Otherwise Title is used, or Identifier when Title
  ''' is blank, and FormatSubProcessStepName is then applied.
  ''' </summary>
  Public Function GetSubProcessStepName(ByVal subProcessId As Integer, ByVal nomeEtapa As String) As String

    If subProcessId < 1 Then Return nomeEtapa
    Dim subproc As IWSubprocess = GetInfo(subProcessId)
    Dim title As String = Nothing

    If subproc IsNot Nothing Then
      If Not String.IsNullOrWhiteSpace(subproc.Title) Then
        title = subproc.Title
      ElseIf Not String.IsNullOrWhiteSpace(subproc.Identifier) Then
        title = subproc.Identifier
      End If
    End If
    GetSubProcessStepName = FormatSubProcessStepName(title, nomeEtapa)

  End Function

  ''' <summary>
  ''' For example, "Purchase" and "Approve" give "Purchase - Approve". A blank title returns only
  ''' the step name.
  ''' </summary>
  Public Function FormatSubProcessStepName(ByVal subprocessTitle As String, ByVal stepName As String) As String
    If String.IsNullOrWhiteSpace(subprocessTitle) Then
      Return stepName
    Else
      Return String.Format("{0} - {1}", subprocessTitle, stepName)
    End If
  End Function
  ''' <summary>
  ''' Only valid for active subprocesses
  ''' </summary>
  Public Function GetSiblingsAndChildren(ByVal subprocessId As Integer) As IEnumerable(Of Integer)
    ' Returns the other active subprocesses of the same item process that share this one's
    ' ActivityId and ParentSubprocessId, plus all of their descendants. The subprocess itself and
    ' its own children are not included, since their parent is not in the list.
    If subprocessId = 0 Then Return New List(Of Integer)
    Dim subprocessInfo As IWSubprocess = GetInfo(subprocessId)

    If subprocessInfo Is Nothing Then Return New List(Of Integer)

    Dim subprocessList As IEnumerable(Of IWSubprocess) = ListActive(subprocessInfo.ItemProcessId)
    Dim firstLevelList As List(Of Integer) = (From s In subprocessList
                           Where s.Id <> subprocessId AndAlso
                                     s.ActivityId = subprocessInfo.ActivityId AndAlso
                                     s.ParentSubprocessId = subprocessInfo.ParentSubprocessId
                           Select s.Id).ToList()

    If firstLevelList Is Nothing Then Return New List(Of Integer)

    Dim cont As Integer = firstLevelList.Count
    ' Each pass adds subprocesses whose parent is already collected but which are not themselves
    ' in the list yet. Growth stops when a pass adds nothing, and the Contains check also ends
    ' looping on circular parent links.
    While cont > 0
      Dim temp As List(Of Integer) = (From s In subprocessList
                           Where (firstLevelList).Contains(s.ParentSubprocessId) AndAlso
                                     Not (firstLevelList).Contains(s.Id)
                           Select s.Id).ToList()
      If temp IsNot Nothing AndAlso temp.Count > 0 Then
        firstLevelList.AddRange(temp)
        cont = temp.Count
      Else
        cont = 0
      End If
    End While
    Return firstLevelList
  End Function
  ''' <summary>
  ''' Only valid for active subprocesses
  ''' </summary>
  Public Function GetChildrenIds(ByVal subprocessId As Integer) As IEnumerable(Of Integer)
    If subprocessId = 0 Then Return New List(Of Integer)
    ' Uses the active list of the item process, or the finished list when there are no active
    ' rows.
    Dim subprocessList As IEnumerable(Of IWSubprocess) = ListSubProcess(subprocessId)

    If subprocessList Is Nothing Then Return New List(Of Integer)

    ' Seeds with direct children, then expands level by level, as in GetSiblingsAndChildren, until
    ' a pass finds no new ids.
    Dim firstLevelList As List(Of Integer) = (From s In subprocessList
                                              Where s.ParentSubprocessId = subprocessId
                                              Select s.Id).ToList()

    If firstLevelList Is Nothing Then Return New List(Of Integer)
    Dim cont As Integer = firstLevelList.Count
    While cont > 0
      Dim temp As List(Of Integer) = (From s In subprocessList
                           Where (firstLevelList).Contains(s.ParentSubprocessId) AndAlso
                                     Not (firstLevelList).Contains(s.Id)
                           Select s.Id).ToList()
      If temp IsNot Nothing AndAlso temp.Count > 0 Then
        firstLevelList.AddRange(temp)
        cont = temp.Count
      Else
        cont = 0
      End If
    End While
    Return firstLevelList
  End Function

  ''' <summary>
  ''' Returns ancestor ids from nearest to farthest, excluding the subprocess itself. A missing
  ''' record, a zero parent or an id already collected ends the walk, so circular links cannot loop
  ''' forever.
  ''' </summary>
  Public Function GetParentIds(ByVal subprocessId As Integer) As IEnumerable(Of Integer)
    Dim retorno As New List(Of Integer)

    If subprocessId = 0 Then Return retorno

    Dim subprocessInfo As IWSubprocess = Nothing

    subprocessInfo = GetInfo(subprocessId)

    If subprocessInfo Is Nothing Then Return retorno
    If subprocessInfo.ParentSubprocessId = 0 Then Return retorno

    Dim parentSubprocessInfo As IWSubprocess = GetInfo(subprocessInfo.ParentSubprocessId)
    Dim parentId As Integer

    Do While Not parentSubprocessInfo Is Nothing
      parentId = parentSubprocessInfo.Id
      If retorno.Contains(parentId) Then Exit Do
      If parentId = 0 Then Exit Do
      retorno.Add(parentId)
      parentSubprocessInfo = GetInfo(parentSubprocessInfo.ParentSubprocessId)
    Loop

    Return retorno
  End Function

  ''' <summary>
  ''' Returns Nothing when the subprocess is unknown. Otherwise it returns the active subprocesses
  ''' of the item process, or the finished ones when the active list is empty.
  ''' </summary>
  Private Function ListSubProcess(ByVal subprocessId As Integer) As IEnumerable(Of IWSubprocess)
    Dim subprocessInfo As IWSubprocess = GetInfo(subprocessId)
    If subprocessInfo Is Nothing Then Return Nothing

    Dim subprocessList As IEnumerable(Of IWSubprocess) = ListActive(subprocessInfo.ItemProcessId)
    If subprocessList Is Nothing OrElse subprocessList.Count = 0 Then
      subprocessList = ListFinished(subprocessInfo.ItemProcessId)
    End If

    Return subprocessList

  End Function

  ''' <summary>
  ''' Builds the list in this order: the id itself, its ancestors, 0, descendants not yet listed,
  ''' and then every other non-loop subprocess of the item process. Ids are appended only once,
  ''' apart from any repeats already present among the ancestors.
  ''' </summary>
  Public Function GetRelatedIds(ByVal subprocessId As Integer) As IEnumerable(Of Integer)

    Dim retorno As New List(Of Integer), parents As IEnumerable(Of Integer), children As IEnumerable(Of Integer)
    Dim subprocessList As IEnumerable(Of IWSubprocess)

    Const subprocessCacheKey As String = "ItemSubProcess.GetRelatedIds.{0}"
    Dim cacheKey As String = String.Format(subprocessCacheKey, subprocessId)
    ' The result is memoized in the current HTTP request's Items, keyed by id. Later calls in the
    ' same request get the same list instance. Outside a web request it is rebuilt on every call.
    If System.Web.HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Items(cacheKey) IsNot Nothing Then
      Return CType(HttpContext.Current.Items(cacheKey), IEnumerable(Of Integer))
    End If

    retorno.Add(subprocessId)

    parents = GetParentIds(subprocessId)
    If parents IsNot Nothing AndAlso parents.Any Then retorno.AddRange(parents)

    ' 0 is always included, so callers matching on it also cover records that belong to no
    ' subprocess.
    If Not retorno.Contains(0) Then retorno.Add(0)

    children = GetChildrenIds(subprocessId)

    If Not children Is Nothing AndAlso children.Any Then
      retorno.AddRange((From i As Integer In children
                        Where Not retorno.Contains(i) Select i))
    End If

    subprocessList = ListSubProcess(subprocessId)

    '\\ Esse cód não retorna sublacos
    If Not subprocessList Is Nothing AndAlso subprocessList.Count > 0 Then
      ' Loop items are excluded from this final sweep. They appear only when reached as the id
      ' itself, an ancestor or a descendant.
      retorno.AddRange((From s As IWSubprocess In subprocessList
                       Where Not s.IsLoopItem AndAlso Not retorno.Contains(s.Id) Select s.Id))
    End If

    If Not HttpContext.Current Is Nothing Then
      HttpContext.Current.Items.Add(cacheKey, retorno)
    End If
    Return retorno
  End Function

  ''' <summary>
  ''' Collects the active subprocesses with the given activity and parent, together with all of
  ''' their descendants. It then bulk-deletes the item process's EtapaItem rows that point to any of
  ''' them. The subprocess records themselves are not deleted.
  ''' </summary>
  Public Sub ClearPending(ByVal activityId As Integer, ByVal parentSubProcessId As Integer, ByVal itemprocessId As Integer)

    Dim itens As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemSubprocess) = CType(ListActive(itemprocessId), IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemSubprocess))
    If itens Is Nothing OrElse itens.Count = 0 Then Exit Sub

    Dim subproc As List(Of DrataVia.WFWorkflow.Objects.ItemSubprocess) = (From s In itens
                              Where s.ActivityId = activityId And s.ParentSubprocessId = parentSubProcessId Select s).ToList()
    If Not subproc.Any Then Exit Sub

    Dim subprocIds As IEnumerable(Of Integer) = (From c In subproc Select c.Id)

    ' The loop repeats while some subprocess has a collected parent but is not collected yet. Each
    ' pass adds all children of the collected set and refreshes the id list, so it stops once no
    ' new descendant exists.
    While (From c In itens Where Not subprocIds.Contains(c.Id) AndAlso subprocIds.Contains(c.ParentSubprocessId)).Any

      subproc.AddRange(From c In itens Where subprocIds.Contains(c.ParentSubprocessId))
      subprocIds = (From c In subproc Select c.Id)
    End While


    'adicionando suprocessos possíveis de estarem nas etapas
    Dim etapas As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaItem) = EtapaItem.List(itemprocessId)
    Dim etapasFiltro As List(Of Integer) = (From f In subproc Select f.Id).ToList()

    ' Steps with SubProcessId 0 (Nothing) are excluded, so steps outside any subprocess are kept.
    Dim objectList As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaItem) = (From f In etapas
                                      Where f.SubProcessId <> Nothing AndAlso etapasFiltro.Contains(f.SubProcessId)
                                      Select f)
    If Not objectList Is Nothing AndAlso objectList.Any Then
      DBContext.BulkDelete(objectList)
    End If

  End Sub

  ''' <summary>
  ''' Returns the lowest active subprocess Id above currentSubProcessId for the activity, or 0 when
  ''' there is none. For example, with ids 5, 8 and 12, a current id of 8 gives 12, and a current id
  ''' of 12 gives 0.
  ''' </summary>
  Public Function GetNextSubProcessId(ByVal itemprocessId As Integer,
                                      ByVal activityId As Integer,
                                      ByVal currentSubProcessId As Integer) As Integer

    Dim subproc = (From s In ListActive(itemprocessId)
                       Where s.ActivityId = activityId AndAlso
                             s.Id > currentSubProcessId
                       Select s).OrderBy(Function(s) s.Id).FirstOrDefault()

    Return If(subproc Is Nothing, Nothing, subproc.Id)

  End Function


  ''' <summary>
  ''' Reads the active or the finished history depending on Finalizado. It returns the distinct
  ''' SubProcessId values of the entries executed by the user, as they appear in the history.
  ''' </summary>
  Public Function GetUserSubprocesses(ByVal itemProcessInfo As IWItemProcesso, ByVal userId As Integer) As _
                       IEnumerable(Of Integer)

    Dim history As IEnumerable(Of IWHistorico)

    If Not itemProcessInfo.Finalizado Then
      history = HistoricoItem.List(itemProcessInfo.Item.Id, , , , itemProcessInfo.ProcessoId)
    Else
      history = HistoricoFinalizado.List(itemProcessInfo.Item.Id, , , , itemProcessInfo.ProcessoId)
    End If

    Return (From h As IWHistorico In history Where h.UsrExecutor = userId Select h.SubProcessId).Distinct()
  End Function



End Module
