' Looks up, deletes and lists item-process records kept in two stores, an active one and a
' finished one, and builds GPS image paths and links for them. Single lookups ask the active store
' first and fall back to the finished one. Listing queries both stores and merges the results
' ordered by start date. The GPS part derives a relative jpg name from the item's folder. When a
' process is given, it withholds that name unless there is a current user and the process's role
' rules allow GPS access.
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.Security
Imports DrataVia.Api
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Library.Encryption
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces


Public Module ItemProcess

#Region "Load Methods"

    ''' <summary>
    ''' Returns the active record when one exists for the id, otherwise whatever the finished store
    ''' yields, which may be Nothing.
    ''' </summary>
    Public Function GetInfo(ByVal itemId As Integer, Optional ByVal preloadProperties As List(Of String) = Nothing) As Interfaces.IWItemProcesso
        Dim processo = ItemProcessoAtivo.GetInfo(itemId, preloadProperties)
        If processo IsNot Nothing Then Return processo
        Return ItemProcessoFinalizado.GetInfo(itemId, preloadProperties)
    End Function

    ''' <summary>
    ''' Prefers the newest unfinished record (highest Id) for the item and process; only when every
    ''' match is finished does it return the newest finished one. Passing -1 and an empty status to
    ''' List leaves counter and status unfiltered.
    ''' </summary>
    Public Function GetInfo(ByVal itemWorkflowId As Integer, ByVal processId As Integer) As Interfaces.IWItemProcesso
        Dim items = List(itemWorkflowId, processId, -1, "")
        If items Is Nothing Then Return Nothing
        Dim item = items.Where(Function(i) i.Finalizado = False).Select(Function(i) i).OrderByDescending(Function(i) i.Id).FirstOrDefault()
        If item IsNot Nothing Then Return item
        Return items.Select(Function(i) i).OrderByDescending(Function(i) i.Id).FirstOrDefault()
    End Function

    Public Function GetInfobyCounter(ByVal processoId As Integer, ByVal itemCounterId As Integer) As Interfaces.IWItemProcesso
        Dim processo = ItemProcessoAtivo.GetInfobyCounter(processoId, itemCounterId)
        If processo IsNot Nothing Then Return processo
        Return ItemProcessoFinalizado.GetInfobyCounter(processoId, itemCounterId)
    End Function

    ''' <summary>
    ''' Asks both stores to delete the id, so the call covers a record whether it is still active or
    ''' already finished.
    ''' </summary>
    Public Sub Delete(ByVal itemId As Integer)
        ItemProcessoAtivo.Delete(itemId, True)
        ItemProcessoFinalizado.Delete(itemId)
    End Sub

    ''' <summary>
    ''' Builds one filter and runs it against both record types. An itemWorkflowId of 0 or less
    ''' matches any record whose item is not null; -1 for processoId or counterId and a blank status
    ''' put no restriction on that field.
    ''' </summary>
    Public Function List(Optional ByVal itemWorkflowId As Integer = 0, Optional ByVal processoId As Integer = -1, Optional ByVal counterId As Integer = -1, Optional ByVal status As String = "") As IEnumerable(Of IWItemProcesso)
        Dim sl = Sort.CreateSortList("DataInicio", True)
        Dim itemFilter As FilterItem = Nothing
        If itemWorkflowId > 0 Then
            itemFilter = Filter.CreateFilter(Expressions.CreateFilter("Item.Id", IListFilter.CompareType.eEquals, itemWorkflowId, True))
        Else
            itemFilter = Filter.CreateFilter(Expressions.CreateFilter("Item.Id", IListFilter.CompareType.eNotNull, itemWorkflowId, True))
        End If
        If processoId <> -1 Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.eEquals, processoId, True)))
        End If
        If counterId <> -1 Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("CounterId", IListFilter.CompareType.eEquals, counterId, True)))
        End If

        If String.IsNullOrWhiteSpace(status) = False Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Item.Status", IListFilter.CompareType.eEquals, status, True)))
        End If

        ' Both queries share the same sort list and filter and bypass the cache.
        Dim itemsAtivos = DBContext.ListItems(Of Objects.ItemProcesso)(sl, itemFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None)
        Dim itemsFinalizados = DBContext.ListItems(Of Objects.ItemProcessoFinalizado)(sl, itemFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None)

        ' When one side is Nothing or empty the other is returned as is, keeping the store's own
        ' sort; if both are empty, itemsAtivos is returned, which may be Nothing.
        If itemsFinalizados Is Nothing OrElse itemsFinalizados.Count = 0 Then
            Return itemsAtivos
        ElseIf itemsAtivos Is Nothing OrElse itemsAtivos.Count = 0 Then
            Return itemsFinalizados
        End If

        Dim items = New List(Of IWItemProcesso)()
        items.AddRange(itemsAtivos)
        items.AddRange(itemsFinalizados)

        ' The merged list needs a new sort because each part is only ordered within its own store;
        ' OrderBy is ascending, so a finished record started at 09:00 comes before an active one
        ' started at 10:00.
        Return (From iw As IWItemProcesso In items Select iw).OrderBy(Function(iw) iw.DataInicio).ToList()

    End Function

    ''' <summary>
    ''' Without incluirFinalizados only the active store is queried; otherwise both are queried with
    ''' the same criteria and merged by ascending DataInicio, as in the other List overload.
    ''' </summary>
    Public Function List(ByVal processoId As Integer, ByVal ownerId As Integer, ByVal itemName As String, ByVal itemId As Integer, ByVal txtStatus As String,
                                ByVal incluirFinalizados As Boolean, Optional ByVal dateStart As Date = Nothing, Optional ByVal dateEnd As Date = Nothing) As IEnumerable(Of IWItemProcesso)

        If Not incluirFinalizados Then
            Return ItemProcessoAtivo.List(processoId, ownerId, itemName, itemId, txtStatus, dateStart, dateEnd)
        End If

        Dim itemsAtivos = ItemProcessoAtivo.List(processoId, ownerId, itemName, itemId, txtStatus, dateStart, dateEnd)

        'como nao temos paginacao associada, retornamos todos os dados, independente da skip\take
        Dim itemsFinalizados = ItemProcessoFinalizado.List(processoId, ownerId, itemName, itemId, txtStatus, dateStart, dateEnd)

        If itemsFinalizados Is Nothing OrElse itemsFinalizados.Count = 0 Then
            Return itemsAtivos
        ElseIf itemsAtivos Is Nothing OrElse itemsAtivos.Count = 0 Then
            Return itemsFinalizados
        End If

        Dim items = New List(Of IWItemProcesso)()
        items.AddRange(itemsAtivos)
        items.AddRange(itemsFinalizados)

        Return (From x As IWItemProcesso In items Select x).OrderBy(Function(x) x.DataInicio).ToList()

    End Function

#End Region

#Region "GPS"

    Friend Function GetGPSRelativeFileName(ByVal itemId As Integer, Optional ByVal processId As Integer = 0) As String
        Return GetGPSRelativeFileName(GetInfo(itemId), processId)
    End Function

    Friend Function GetGPSRelativeFileName(ByVal itemInfo As IWItemProcesso, ByVal processId As Integer) As String

        'verifica se existe info
        If itemInfo Is Nothing Then Return Nothing

        ' Joins the item's relative folder with ITEM_<id>_GPS.jpg and turns backslashes into
        ' forward slashes, so id 42 ends in /ITEM_42_GPS.jpg.
        Dim relativePath = IO.Path.Combine(ItemWorkflow.GetRelativeItemPath(itemInfo.Item), String.Format("ITEM_{0}_GPS.jpg", itemInfo.Id)).Replace("\", "/")

        'caso nao passar processo retorna o relative FileName
        If processId = 0 Then
            ' A processId of 0 skips the user and permission checks entirely.
            Return relativePath
        End If

        'validando user logado
        If AdvancedManagement.UserInfoManager.CurrentUser Is Nothing Then Return Nothing

        'validando permissao nas regras de GPS
        If Not HasGPSAccess(processId) Then Return Nothing


        Return relativePath

    End Function

    ''' <summary>
    ''' Denies access when SemGPS or GPSSimplificado holds roles and IsInRoles matches them; a blank
    ''' role list never denies.
    ''' </summary>
    Public Function HasGPSAccess(ByVal processId As Integer) As Boolean
        Dim processoInfo = Processo.GetInfo(processId)
        If Not String.IsNullOrWhiteSpace(processoInfo.SemGPS) AndAlso IsInRoles(processoInfo.SemGPS) Then Return False
        If Not String.IsNullOrWhiteSpace(processoInfo.GPSSimplificado) AndAlso IsInRoles(processoInfo.GPSSimplificado) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty string rather than Nothing on any failure: a non-positive id, an unknown
    ''' record, no user, an unknown process, or a user in the SemGPS roles. Unlike HasGPSAccess,
    ''' GPSSimplificado does not block the link.
    ''' </summary>
    Friend Function GetGPSUrl(ByVal itemProcessoId As Integer, Optional ByVal userId As Integer = 0) As String
        If itemProcessoId <= 0 Then Return String.Empty
        Dim ipInfo = GetInfo(itemProcessoId)
        If ipInfo Is Nothing Then Return String.Empty

        ' When GetUser finds nobody for userId, the current user is used instead.
        Dim user = AdvancedManagement.UserInfoManager.GetUser(userId)
        If user Is Nothing Then user = AdvancedManagement.UserInfoManager.CurrentUser
        Dim processoInfo = Processo.GetInfo(ipInfo.ProcessoId)
        If user Is Nothing OrElse processoInfo Is Nothing OrElse Not String.IsNullOrWhiteSpace(processoInfo.SemGPS) AndAlso IsInRoles(processoInfo.SemGPS) Then Return String.Empty

        ' Joins the record id and the user id with a pipe and encrypts them into one token, which
        ' becomes the path segment of the API url.
        Dim encParams = EncQueryStr(String.Format("{0}|{1}", itemProcessoId, user.Id))

        Return ZallavanAppLoader.ApiUrl(String.Format("lorvavex/gps/{0}/", encParams))
    End Function

#End Region

End Module
