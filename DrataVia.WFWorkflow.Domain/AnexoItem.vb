' Stores and looks up workflow attachment records through the shared DBContext mapper, building
' FilterItem trees whose AndFilter nodes are all required and whose OrFilter nodes are
' alternatives. Create deactivates earlier active attachments for the same item, subprocess, type
' and activity alias or id before inserting, and clears a per-request cache entry for them. The
' lookup and listing methods widen a subprocess id to its related ids through
' ItemSubProcess.GetRelatedIds. Sets of 800 or more related ids are not sent as an IN filter;
' those rows are filtered in memory after loading instead. Existing attachments are deactivated by
' setting Ativo to False, not deleted, so history stays queryable.
Imports System.Web
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module AnexoItem

    Public Function GetInfo(ByVal itemId As Integer) As Objects.AnexoItem
        Return DBContext.GetItem(Of Objects.AnexoItem)(itemId)
    End Function
    ''' <summary>
    ''' Unless manterAtivos is True, earlier active attachments are switched off before the insert.
    ''' They are matched by AliasAtiv when it is not blank, otherwise by AtividadeId, within the
    ''' same item, subprocess and attachment type. The return value is itemInfo.Id as it stands
    ''' after AddItem.
    ''' </summary>
    Public Function Create(ByRef itemInfo As Objects.AnexoItem, Optional manterAtivos As Boolean = False) As Integer
        If Not manterAtivos Then
            'Elimina anexos ja existentes
            If Not String.IsNullOrWhiteSpace(itemInfo.AliasAtiv) Then
                EliminaAtivos(itemInfo.ItemWorkflowId, itemInfo.AliasAtiv, itemInfo.SubProcessId, itemInfo.TipoAnexo)
            Else
                EliminaAtivosAtividade(itemInfo.ItemWorkflowId, itemInfo.AtividadeId, itemInfo.SubProcessId, 0, itemInfo.TipoAnexo)
            End If
        End If
        ' remove runtime cached values
        Dim cacheKey As String = $"Lorvavex.FileAttachmentRead.{itemInfo.ItemWorkflowId}.{itemInfo.SubProcessId}.{itemInfo.AliasAtiv.ToLower}.{False}[{itemInfo.AtividadeId}]"
        If HttpContext.Current IsNot Nothing Then
            HttpContext.Current.Items.Remove(cacheKey)
        End If

        DBContext.AddItem(itemInfo)
        Return itemInfo.Id
    End Function
    ''' <summary>
    ''' Inserts all items in one bulk call, with none of the deactivation or cache removal that
    ''' Create does.
    ''' </summary>
    Public Sub BatchCreate(ByRef items As IEnumerable(Of Objects.AnexoItem))
        DBContext.BulkInsert(items)
    End Sub
    Public Sub Update(ByVal itemInfo As Objects.AnexoItem)
        DBContext.UpdateItem(Of Objects.AnexoItem)(itemInfo)
    End Sub
    ''' <summary>
    ''' Same update path as above, for finalized attachment records.
    ''' </summary>
    Public Sub Update(ByVal itemInfo As Objects.AnexoFinalizado)
        DBContext.UpdateItem(Of Objects.AnexoFinalizado)(itemInfo)
    End Sub
    ''' <summary>
    ''' Passes Date.MinValue, which turns off the time-window filter. Ascending is False, so among
    ''' several matches the newest by Inclusao or the highest Id wins.
    ''' </summary>
    Public Function GetInfo(ByVal itemWorkflowId As Integer, ByVal activityIdentifier As String, ByVal subprocessId As Integer, ByVal dataOnly As Boolean, ByVal activeOnly As Boolean) As Objects.AnexoItem
        Return GetInfo(itemWorkflowId, activityIdentifier, subprocessId, dataOnly, activeOnly, Date.MinValue, False)
    End Function
    ''' <summary>
    ''' Looks for an attachment stored within five seconds either side of attachDateTime. Ascending
    ''' order makes the earliest match win.
    ''' </summary>
    Public Function GetInfo(ByVal itemWorkflowId As Integer, ByVal activityIdentifier As String, ByVal subprocessId As Integer, ByVal dataOnly As Boolean, ByVal activeOnly As Boolean, ByVal attachDateTime As Date) As Objects.AnexoItem
        Return GetInfo(itemWorkflowId, activityIdentifier, subprocessId, dataOnly, activeOnly, attachDateTime, True)
    End Function
    Public Function GetInfo(ByVal itemWorkflowId As Integer, ByVal activityIdentifier As String, ByVal subprocessId As Integer, ByVal dataOnly As Boolean, ByVal activeOnly As Boolean, ByVal attachDateTime As Date, ByVal sortAscending As Boolean) As Objects.AnexoItem
        ' activeItem is True, so the rows come from AnexoItem and the cast keeps the concrete
        ' type.
        Return TryCast(GetInfo(itemWorkflowId, True, activityIdentifier, subprocessId, dataOnly, activeOnly, attachDateTime, sortAscending), Objects.AnexoItem)
    End Function
    ''' <summary>
    ''' activeItem selects the table. True queries AnexoItem filtered on Item.Id, and False queries
    ''' AnexoFinalizado filtered on ItemWorkflowId. Returns Nothing when no row matches.
    ''' </summary>
    Friend Function GetInfo(ByVal itemWorkflowId As Integer, activeItem As Boolean, ByVal activityIdentifier As String, ByVal subprocessId As Integer, ByVal dataOnly As Boolean, ByVal activeOnly As Boolean, ByVal attachDateTime As Date, ByVal sortAscending As Boolean) As Objects.Interfaces.IWAnexo
        Dim resultItem As Objects.Interfaces.IWAnexo
        Dim mainFilter As FilterItem
        If activeItem Then
            mainFilter = Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.Equal, itemWorkflowId))
        Else
            mainFilter = Filter.CreateFilter(CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, itemWorkflowId))
        End If

        Dim resultInt As Integer = 0

        ' A numeric identifier is treated as an activity id. If that activity defines AliasAnexo,
        ' the alias replaces the identifier, while resultInt keeps the number for the OR filter
        ' below.
        If IsNumeric(activityIdentifier) Then
            resultInt = CInt(activityIdentifier)
            Dim activityObj = Atividade.GetInfo(activityIdentifier)
            If activityObj IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(activityObj.AliasAnexo) Then
                activityIdentifier = activityObj.AliasAnexo
            End If
        End If

        ' The trace is written after the alias substitution, so it shows the alias rather than the
        ' number when one was found.
        WFWorkflow.Domain.Tools.Dados.WriteTraceInfo($"ItemId:{itemWorkflowId} / ActivityIdentifier :{activityIdentifier} / SubProcessId:{subprocessId} / ActiveOnly:{activeOnly} / DataOnly:{dataOnly} / AttachDateTime:{attachDateTime}")
        ' Still numeric means no alias was found. In that case only rows for that AtividadeId
        ' whose AliasAtiv is null or empty match, and the oldest match is preferred. Example: "42"
        ' with no alias gives AtividadeId = 42 AND (AliasAtiv IS NULL OR AliasAtiv = ''). The
        ' ElseIf case is "42" whose activity has alias "contrato", which gives AliasAtiv =
        ' 'contrato' OR AtividadeId = 42. Text input, or "0", falls through to the alias-only
        ' filter.
        If IsNumeric(activityIdentifier) Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("AtividadeId", IListFilter.CompareType.Equal, Integer.Parse(activityIdentifier))))
            Dim aliasCheck = Filter.CreateFilter(CreateFilter("AliasAtiv", IListFilter.CompareType.IsNull, vbNullString))
            aliasCheck.OrFilter.Add(Filter.CreateFilter(CreateFilter("AliasAtiv", IListFilter.CompareType.Equal, String.Empty)))
            mainFilter.AndFilter.Add(aliasCheck)
            sortAscending = True
        ElseIf resultInt <> 0 Then
            Dim activityCheck = Filter.CreateFilter(CreateFilter("AliasAtiv", IListFilter.CompareType.Equal, activityIdentifier))
            activityCheck.OrFilter.Add(Filter.CreateFilter(CreateFilter("AtividadeId", IListFilter.CompareType.Equal, resultInt)))
            mainFilter.AndFilter.Add(activityCheck)
        Else
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("AliasAtiv", IListFilter.CompareType.Equal, activityIdentifier)))
        End If
        Dim useSubqueryForIn As Boolean = False
        Dim subprocessIds As New ArrayList()
        ' A subprocess id of zero or less adds no subprocess filter at all.
        If subprocessId > 0 Then
            subprocessIds.AddRange(ItemSubProcess.GetRelatedIds(subprocessId).ToArray)
            WFWorkflow.Domain.Tools.Dados.WriteTraceInfo($"RelatedIds :{String.Join(",", subprocessIds.ToArray())}")

            ' Below 800 related ids, the set goes into an IN filter. At 800 or more, no subprocess
            ' filter is sent to the query, and matching is done in memory further down.
            If subprocessIds.Count < 800 Then
                mainFilter.AndFilter.Add(Filter.CreateFilter(CreateInFilter("SubProcessId", subprocessIds)))
            Else
                useSubqueryForIn = True
            End If

        End If
        If activeOnly Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        End If
        If dataOnly Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.Equal, CInt(Constantes.TipoAnexo.Dado))))
        End If

        ' The window is half-open. For example, 10:00:00 matches Inclusao from 09:59:55 inclusive
        ' up to 10:00:05 exclusive.
        If attachDateTime > Date.MinValue Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Inclusao", IListFilter.CompareType.GreaterOrEqual, attachDateTime.AddSeconds(-5))))
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Inclusao", IListFilter.CompareType.LessThan, attachDateTime.AddSeconds(5))))
        End If

        Dim items As IEnumerable(Of IWAnexo)
        If activeItem Then
            items = DBContext.ListItems(Of Objects.AnexoItem)(Sort.CreateSortList("Inclusao", sortAscending), mainFilter)
        Else
            items = DBContext.ListItems(Of Objects.AnexoFinalizado)(Sort.CreateSortList("Inclusao", sortAscending), mainFilter)
        End If

        ' A single result is returned as it is. With several results, a row whose SubProcessId
        ' equals the requested one exactly is preferred, taking the first in Inclusao order.
        ' Otherwise the related-id subset is used, and the lowest Id is picked when ascending or
        ' the highest when descending.
        If items IsNot Nothing AndAlso items.Any Then
            If items.Count = 1 Then
                resultItem = items.First
            Else
                ' Added check for parent anexo
                Dim matchItems = items.Where(Function(p) p.SubProcessId = subprocessId)
                If matchItems.Select(Function(p) p).Any Then
                    resultItem = matchItems.Select(Function(p) p).First
                Else
                    If useSubqueryForIn Then
                        ' #MigracaoNet6 Enumerable.Any didn't generate correct sql
                        items = items.ToArray
                        items = items.Where(Function(anx) subprocessIds.Contains(anx.SubProcessId)).ToArray
                    End If

                    ' If in-memory filtering leaves nothing, resultItem is never assigned and the
                    ' function returns Nothing.
                    If items IsNot Nothing AndAlso items.Any Then
                        If sortAscending Then
                            resultItem = items.OrderBy(Function(x) x.Id).FirstOrDefault
                        Else
                            resultItem = items.OrderByDescending(Function(x) x.Id).FirstOrDefault
                        End If
                    End If
                End If
            End If
        Else
            resultItem = Nothing
        End If

        Return resultItem
    End Function
    Public Sub Delete(ByVal itemId As Integer)
        ' Permanently removes the row by its id, unlike the Elimina methods, which only clear
        ' Ativo.
        DBContext.DeleteItem(Of Objects.AnexoItem)(itemId.ToString, String.Empty, False)
    End Sub
    ''' <summary>
    ''' A processoId of -1 means any process. By default only active attachments are counted, and
    ''' Dado-type attachments are excluded unless dados is True.
    ''' </summary>
    Public Function Count(ByVal itemWorkflowId As Integer, Optional ByVal processoId As Integer = -1, Optional ByVal ativos As Boolean = True, Optional ByVal dados As Boolean = False) As Integer
        Dim mainFilter As FilterItem = Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.Equal, itemWorkflowId))

        If processoId <> -1 Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId)))
        End If

        If ativos Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        End If
        If Not dados Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.NotEqual, CInt(Constantes.TipoAnexo.Dado))))
        End If
        Return DBContext.CountItems(Of Objects.AnexoItem)(mainFilter)
    End Function
    ''' <summary>
    ''' Rows are ordered by Nome, then AtividadeId, then Inclusao in the requested direction. When
    ''' nothing matches, the result is Nothing, not an empty sequence, so callers must check for it.
    ''' </summary>
    Public Function List(ByVal itemWorkflowId As Integer, ByVal processoId As Integer, subProcessId As Integer, ByVal somenteAtivos As Boolean, ByVal incluirDados As Boolean, ascendingByInsertedDate As Boolean) As IEnumerable(Of Objects.AnexoItem)
        Dim sortList As New List(Of ISortCriteria)
        sortList.Add(Sort.CreateSortCriteria("Nome", True))
        sortList.Add(Sort.CreateSortCriteria("AtividadeId", True))
        sortList.Add(Sort.CreateSortCriteria("Inclusao", ascendingByInsertedDate))

        Dim mainFilter As FilterItem = Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.Equal, itemWorkflowId))
        ' Only positive process ids filter, so the -1 default of the shorter overload means all
        ' processes.
        If processoId > 0 Then mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId)))
        Dim useSubQueryFor2100 As Boolean = False
        Dim subprocessRelatedIds As New ArrayList
        If subProcessId > 0 Then
            subprocessRelatedIds.AddRange(ItemSubProcess.GetRelatedIds(subProcessId).ToArray)

            If subprocessRelatedIds.Count < 800 Then
                mainFilter.AndFilter.Add(Filter.CreateFilter(CreateInFilter("SubProcessId", subprocessRelatedIds)))
            Else
                useSubQueryFor2100 = True
            End If
        End If

        If somenteAtivos Then mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        If Not incluirDados Then mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.NotEqual, CInt(Constantes.TipoAnexo.Dado))))

        Dim result = DBContext.ListItems(Of Objects.AnexoItem)(sortList, mainFilter)
        If result Is Nothing OrElse Not result.Any Then
            Return Nothing
        Else
            ' When the related-id set was too large for an IN filter, the unfiltered rows are
            ' narrowed here in memory. The result can then be empty without turning into Nothing.
            If useSubQueryFor2100 Then
                result = result.ToArray
                result = result.Where(Function(anx) subprocessRelatedIds.Contains(anx.SubProcessId)).ToArray
            End If
            Return result
        End If
    End Function
    Public Function ListAll(Optional ByVal processoId As Integer = 0, Optional ByVal subProcessId As Integer = 0, Optional ByVal somenteAtivos As Boolean = True, Optional ByVal incluirDados As Boolean = False) As IEnumerable(Of Objects.AnexoItem)

        ' Item.Id >= 0 gives a root node for the other filters to attach to, so the list covers
        ' every workflow item. No sort is requested.
        Dim mainFilter As FilterItem = Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.GreaterOrEqual, 0))
        If processoId > 0 Then mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId)))
        Dim useSubQueryFor2100 As Boolean = False
        Dim subprocessRelatedIds As New ArrayList
        If subProcessId > 0 Then
            subprocessRelatedIds.AddRange(ItemSubProcess.GetRelatedIds(subProcessId).ToArray)

            If subprocessRelatedIds.Count < 800 Then
                mainFilter.AndFilter.Add(Filter.CreateFilter(CreateInFilter("SubProcessId", subprocessRelatedIds)))
            Else
                useSubQueryFor2100 = True
            End If
        End If

        If somenteAtivos Then mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        If Not incluirDados Then mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.NotEqual, CInt(Constantes.TipoAnexo.Dado))))

        Dim result = DBContext.ListItems(Of Objects.AnexoItem)(Nothing, mainFilter)
        If result Is Nothing OrElse Not result.Any Then
            Return Nothing
        Else
            If useSubQueryFor2100 Then
                result = result.ToArray
                result = result.Where(Function(anx) subprocessRelatedIds.Contains(anx.SubProcessId)).ToArray
            End If
            Return result
        End If
    End Function
    Public Function List(ByVal itemWorkflowId As Integer, Optional ByVal processoId As Integer = -1, Optional ByVal ativos As Boolean = True, Optional ByVal dados As Boolean = False) As IEnumerable(Of Objects.AnexoItem)
        ' Delegates with subProcessId 0, so there is no subprocess filter, and with newest-first
        ' Inclusao order.
        Return List(itemWorkflowId, processoId, 0, ativos, dados, False)
    End Function
    ''' <summary>
    ''' Lists only Dado-type attachments of one item whose Id is above idRangeStart and whose
    ''' Inclusao lies in [anexoStartDate, anexoEndDate). Results come newest first and then by
    ''' AtividadeId.
    ''' </summary>
    Public Function List(ByVal itemWorkflowId As Integer, idRangeStart As Integer, anexoStartDate As Date, anexoEndDate As Date) As IEnumerable(Of Objects.AnexoItem)
        Dim sortList As New List(Of ISortCriteria)
        sortList.Add(Sort.CreateSortCriteria("Inclusao", False))
        sortList.Add(Sort.CreateSortCriteria("AtividadeId", True))

        Dim mainFilter As FilterItem = Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.Equal, itemWorkflowId))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.Equal, CInt(Constantes.TipoAnexo.Dado))))

        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Id", IListFilter.CompareType.GreaterThan, idRangeStart)))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Inclusao", IListFilter.CompareType.GreaterOrEqual, anexoStartDate)))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Inclusao", IListFilter.CompareType.LessThan, anexoEndDate)))

        Return DBContext.ListItems(Of Objects.AnexoItem)(sortList, mainFilter)
    End Function

    ''' <summary>
    ''' Deactivates every active attachment of the item with this exact alias, type and
    ''' SubProcessId. Related subprocesses are not included. Each row is saved by its own Update
    ''' call.
    ''' </summary>
    Public Sub EliminaAtivos(ByVal itemWorkflowId As Integer, ByVal itemAlias As String, subProcessId As Integer, tipoitem As Constantes.TipoAnexo)
        Dim mainFilter As FilterItem = DrataVia.DataMapper.Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.Equal, itemWorkflowId))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("AliasAtiv", IListFilter.CompareType.Equal, itemAlias)))

        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.Equal, CInt(tipoitem))))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("SubProcessId", IListFilter.CompareType.Equal, subProcessId)))

        Dim anexos As IEnumerable(Of Objects.AnexoItem)
        anexos = DBContext.ListItems(Of Objects.AnexoItem)(Nothing, mainFilter)
        If anexos IsNot Nothing Then
            For Each anx In anexos
                anx.Ativo = False
                Update(anx)
            Next
        End If
    End Sub

    ' atualiza todos os items anteriores das mesma suposta atividade
    Public Sub EliminaAtivosAtividade(ByVal itemWorkflowId As Integer, ByVal atividadeId As Integer, subProcessId As Integer, Optional skipId As Integer = 0, Optional tipoItem As Constantes.TipoAnexo = Constantes.TipoAnexo.Nenhum)
        ' Same as EliminaAtivos but matches on AtividadeId. The type filter is applied only when
        ' tipoItem is not Nenhum, so the default clears active attachments of every type for that
        ' activity.
        Dim mainFilter As FilterItem = Filter.CreateFilter(CreateFilter("Item.Id", IListFilter.CompareType.Equal, itemWorkflowId))
        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("AtividadeId", IListFilter.CompareType.Equal, atividadeId)))

        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("Ativo", IListFilter.CompareType.Equal, True)))
        If tipoItem <> Constantes.TipoAnexo.Nenhum Then
            mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("TipoAnexoInt", IListFilter.CompareType.Equal, CInt(tipoItem))))
        End If

        mainFilter.AndFilter.Add(Filter.CreateFilter(CreateFilter("SubProcessId", IListFilter.CompareType.Equal, subProcessId)))

        Dim anexos As IEnumerable(Of Objects.AnexoItem)
        anexos = DBContext.ListItems(Of Objects.AnexoItem)(Nothing, mainFilter)
        If anexos IsNot Nothing Then
            For Each anx In anexos
                anx.Ativo = False
                Update(anx)
            Next
        End If
    End Sub

End Module
