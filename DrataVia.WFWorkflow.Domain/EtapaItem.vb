' Manages the step items of running processes, together with each item's editor list and the
' analytics kept by Analytics.AnalyticsManager. Create and Update both save the item first, then
' call UpdateEditors, which needs the saved Id to reconcile the editor rows, and then notify
' analytics. Delete runs in the reverse order. It removes non-deadline actions, copies the item's
' deadline into its step statistics and closes analytics while the item still exists, and only
' then deletes it.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext

Imports System.IO

Imports DrataVia.Library.GeneralFunctions
Imports DrataVia.Library.ValidationFunctions
Imports DrataVia.Objects.BusinessFacade
Imports DrataVia.Library
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.Interfaces
Imports DrataVia.Globalization
Imports DrataVia.Globalization.WebGlobalization.Translations
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module EtapaItem
    ''' <summary>
    ''' With loadUsers, the item is read through the EtapaItemUsers type and converted with
    ''' ToEtapaItem, so the result carries its users; a missing item then gives Nothing.
    ''' </summary>
    Public Function GetInfo(ByVal itemId As Integer, Optional loadUsers As Boolean = False) As DrataVia.WFWorkflow.Objects.EtapaItem
        If loadUsers Then
            Dim editorItem As Objects.EtapaItemUsers = DBContext.GetItem(Of Objects.EtapaItemUsers)(itemId)
            If Not editorItem Is Nothing Then
                Return editorItem.ToEtapaItem
            Else
                Return Nothing
            End If
        Else
            Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.EtapaItem)(itemId)
        End If
    End Function

    Public Sub Delete(ByVal itemId As Integer)
        Dim acoes As IEnumerable(Of Objects.AcaoItem) = AcaoItem.List(itemId)
        If Not acoes Is Nothing AndAlso acoes.Count > 0 Then
            'deletando phantoms
            For Each item In (From a In acoes Where a.PrazoProcesso = False Select a)
                AcaoItem.Delete(item.Id)
            Next
        End If

        ' The item is loaded again here so its Deadline can be copied into the step statistics and
        ' its analytics closed before the row is deleted. If it is already gone, only the action
        ' cleanup above takes effect.
        Dim iteminfo As Objects.EtapaItem = GetInfo(itemId)
        If Not iteminfo Is Nothing Then
            Dim etapaStats As Objects.EstatisticaEtapa = EstatisticaEtapa.GetItemEtapa(itemId)
            If Not etapaStats Is Nothing Then
                etapaStats.DeadLine = iteminfo.Deadline
                EstatisticaEtapa.Update(etapaStats)
            End If
            Analytics.AnalyticsManager.CloseStepAnalytics(iteminfo)
            DBContext.DeleteItem(iteminfo)
        End If
    End Sub

    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.EtapaItem) As Integer
        ' The start date defaults to the current time and the SLA to the default one. AddItem runs
        ' before UpdateEditors because the editor reconciliation looks up editors by the new
        ' item's Id.
        If Not ItemInfo.DataInicio.HasValue Then ItemInfo.DataInicio = Now
        If ItemInfo.EtapaSla Is Nothing Then
            ItemInfo.EtapaSla = EtapaSla.GetDefault
        End If
        DBContext.AddItem(ItemInfo)

        'carregando tabela de editores atual
        UpdateEditors(ItemInfo)
        ' Analytics receive the owning active process item, looked up by ItemProcessoId, together
        ' with the step item.
        Analytics.AnalyticsManager.CreateStepAnalytics(ItemProcessoAtivo.GetInfo(ItemInfo.ItemProcessoId, Nothing), ItemInfo)
        Return ItemInfo.Id
    End Function

    Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.EtapaItem)
        DBContext.UpdateItem(ItemInfo)
        'carregando tabela de editores atual
        UpdateEditors(ItemInfo)
        Analytics.AnalyticsManager.UpdateStepAnalytics(ItemInfo)
    End Sub


    Public Function ListAttached( ByVal userId As Integer) As System.Collections.Generic.IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaItem)
        Dim ifilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("UsuVinculado", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, userId))
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.EtapaItem)(Nothing, ifilter)
    End Function

    Public Function List(Optional ByVal itemProcessoId As Integer = -1, Optional ByVal etapaId As Integer = -1, Optional ByVal ativas As Boolean = False, Optional ByVal usuCriador As Integer = 0, Optional ByVal includeUsers As Boolean = False) As System.Collections.Generic.IEnumerable(Of  DrataVia.WFWorkflow.Objects.EtapaItem)
        ' Each criterion that is set is ANDed in: the first one becomes the root filter and later
        ' ones join its AndFilter. itemProcessoId and etapaId use -1 for no filter, and usuCriador
        ' filters only above 0. With nothing set, a Nothing filter is passed and every item is
        ' listed, sorted by Id.
        Dim ifilter As FilterItem = Nothing
        If ativas Then ifilter = Filter.CreateFilter(Expressions.CreateFilter("Enabled", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, True))
        If itemProcessoId <> -1 Then
            Dim xfilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, itemProcessoId))
            If ifilter Is Nothing Then
                ifilter = xfilter
            Else
                ifilter.AndFilter.Add(xfilter)
            End If
        End If
        If etapaId <> -1 Then
            Dim xfilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("EtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, etapaId))
            If ifilter Is Nothing Then
                ifilter = xfilter
            Else
                ifilter.AndFilter.Add(xfilter)
            End If
        End If
        If usuCriador > 0 Then
            Dim xfilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("UsuCriador", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, usuCriador))
            If ifilter Is Nothing Then
                ifilter = xfilter
            Else
                ifilter.AndFilter.Add(xfilter)
            End If
        End If
        If includeUsers Then
            ' With includeUsers, the rows are read as EtapaItemUsers and projected to EtapaItem by
            ' a LINQ query, which runs only when the result is enumerated.
            Return From i In DBContext.ListItems(Of Objects.EtapaItemUsers)(Sort.CreateSortList("Id"), ifilter) Select i.ToEtapaItem
        Else
            Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.EtapaItem)(Sort.CreateSortList("Id"), ifilter)
        End If

    End Function
    Public Function GetLastExec(ByVal stepId As Integer) As Date
        Dim icheck As Objects.EtapaItem = (DBContext.ListItems(Of Objects.EtapaItem)(Sort.CreateSortList("DataInicio", False), Filter.CreateFilter(Expressions.CreateFilter("EtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, stepId)), , 1)).FirstOrDefault
        ' When the step has never run, or its latest item has no start date, Return Nothing yields
        ' the default Date value rather than a null.
        If icheck Is Nothing OrElse icheck.DataInicio Is Nothing Then
            Return Nothing
        Else
            Return icheck.DataInicio.Value
        End If
    End Function
    ''' <summary>
    ''' Makes the stored editor rows match itemInfo.Users. A nonzero UsuVinculado, tested as a
    ''' Boolean, replaces Users with that single user. Each distinct UserId is created if missing;
    ''' otherwise its existing row key is removed from currentkeys. Keys left over are then deleted.
    ''' Example: stored users 5 (row 10) and 7 (row 11), and Users 7, 9, 7. User 9 is created, key
    ''' 11 is removed, the second 7 is skipped and row 10 is deleted. An empty or Nothing Users list
    ''' leaves the stored editors untouched.
    ''' </summary>
    Private Sub UpdateEditors(ByVal itemInfo As Objects.EtapaItem)
        If itemInfo.UsuVinculado Then
            itemInfo.Users = New List(Of Objects.EtapaItemEditors) From {
                New Objects.EtapaItemEditors With {.EtapaItem = itemInfo, .UserId = itemInfo.UsuVinculado}}
        End If
        If Not itemInfo.Users Is Nothing AndAlso itemInfo.Users.Any Then
            Dim currenteditors As IEnumerable(Of Objects.EtapaItemEditors) = EtapaItemEditors.List(itemInfo.Id)
            If currenteditors Is Nothing Then
                currenteditors = New List(Of Objects.EtapaItemEditors)
            End If
            Dim processedsusers As New List(Of Integer)
            Dim currentkeys As List(Of Integer) = (From e In currenteditors Select e.Id).ToList
            For Each usereditor As Objects.EtapaItemEditors In itemInfo.Users
                If Not processedsusers.Contains(usereditor.UserId) Then
                    Dim founduser As Objects.EtapaItemEditors = (From e In currenteditors Where e.UserId = usereditor.UserId Select e).FirstOrDefault
                    If founduser Is Nothing Then
                        EtapaItemEditors.Create(usereditor)
                    Else
                        currentkeys.Remove(founduser.Id)
                    End If
                    processedsusers.Add(usereditor.UserId)
                End If
            Next 'forusereditor
            For Each invalideditor As Integer In currentkeys
                EtapaItemEditors.Delete(invalideditor)
            Next
        End If
    End Sub

End Module
