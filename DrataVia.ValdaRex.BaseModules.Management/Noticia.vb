Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.ValdaRex.BaseModules.Management.CentralNoticias.Tools
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports System.Threading

Public Class Noticia

#Region "Private Members"

	''' <summary>
	''' Guards only the load of the full news list in GetFullNewsList.
	''' </summary>
	Private Shared syncObject As New Object
	''' <summary>
	''' Apply some filters that need to run on Application Level
	''' </summary>
	''' <param name="itemCount"></param>
	''' <param name="destaques"></param>
	''' <param name="banners"></param>
	''' <param name="editorias"></param>
	''' <param name="tagFilter"></param>
	''' <param name="startDate"></param>
	''' <param name="endDate"></param>
	''' <param name="keywords"></param>
	''' <param name="withImages"></param>
	''' <param name="checkIndex"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Shared Function GetNonPagedFromDB(ByVal itemCount As Integer, ByVal destaques As Integer, ByVal banners As Integer, ByVal editorias As ArrayList, ByVal tagFilter As String, ByVal startDate As Date, ByVal endDate As Date, ByVal keywords As String, ByVal withImages As Integer, ByVal checkIndex As Boolean) As IEnumerable(Of NoticiaViewModel)

		' The key holds the current user id because VerifyReader filters by that user's roles. All
		' anonymous visitors share one entry.
		Dim cacheKey As String = GetCacheKey(itemCount, destaques, banners, editorias, tagFilter, startDate, endDate, keywords, withImages, checkIndex)
		Dim resultSet As IEnumerable(Of NoticiaViewModel)
		resultSet = DirectCast(GetFromCache(cacheKey), IEnumerable(Of NoticiaViewModel))

		If Not resultSet Is Nothing Then
			' The cast holds because every path that stores into this cache key stores an array.
			resultSet = ReplaceListChars("|", "&#124;", DirectCast(resultSet, NoticiaViewModel()))
			Return resultSet
		Else
			Try
				'Pegar todos os itens, filtrados unicamente pelo Readers e pela Data
				Dim fullList() As NoticiaViewModel = GetFullNewsList()
				' Sections are loaded once per list build, so VerifyReader can use section readers
				' for items that have no Readers of their own.
				Dim groups = Editoria.List()

				'Get Editoria ids from argument
				Dim editoriaStrings As List(Of String) = Nothing
				' Section ids are wrapped in commas so that a plain substring test on
				' item.Editorias matches whole ids only: ",5," is not found in ",3,15,", so
				' section 5 does not match section 15.
				If ((Not editorias Is Nothing) AndAlso (editorias.Count > 0)) Then
					editoriaStrings = New List(Of String)
					For Each i As Integer In editorias
						editoriaStrings.Add(String.Format(",{0},", i))
					Next
				End If

				'Get Tag filtered items
				Dim tagResultSet As List(Of Integer) = Nothing
				If Not String.IsNullOrWhiteSpace(tagFilter) Then
					Dim taggedList As ArrayList = Tags.List(tagFilter, "", GetModuleGUID)
					' No tagged items means nothing can match, so the call returns an empty list
					' without filtering.
					If taggedList Is Nothing OrElse taggedList.Count = 0 Then
						resultSet = New NoticiaViewModel() {}
						Return resultSet
					End If
					tagResultSet = New List(Of Integer)
					'Get the Values from the returned items that are numeric
					For i As Integer = 0 To taggedList.Count - 1
						If IsNumeric(CType(taggedList(i), ValdaRex.ValueObjects.Tags).Identifier) Then
							tagResultSet.Add(CInt(CType(taggedList(i), ValdaRex.ValueObjects.Tags).Identifier))
						End If
					Next
				End If

				'Filter the returned items
				resultSet = fullList.Where(Function(n As NoticiaViewModel) (n.Inicio = Date.MinValue OrElse n.Inicio <= Now) AndAlso
																	 (n.Final = Date.MinValue OrElse n.Final > Now) AndAlso
																	 VerifyEditoria(n, editoriaStrings) AndAlso
																	 VerifyTags(n, tagResultSet) AndAlso
																	 VerifyDates(n, startDate, endDate) AndAlso
																	 VerifyFilters(n, destaques, banners, withImages) AndAlso
																	 VerifyReader(n, groups))
				' The Where above is lazy. ToArray evaluates it once here, so Now is read during
				' this call only. It also makes the result an array, which the cast in
				' ReplaceListChars and later cache reads need.
				resultSet = (From nn In resultSet Select nn).ToArray
				'Apply any remaining filters
				If itemCount > 0 Then resultSet = resultSet.Take(itemCount).ToArray

				'Check that number of items returned is complete (itemCount items were returned)
				If itemCount = 0 Then itemCount = resultSet.Count
				' The fallback only fires when a positive itemCount was not reached and a
				' Destaques filter was set. The inner call passes destaques 0, so it recurses at
				' most once. Its result includes non-highlighted items, and it is stored under its
				' own key.
				If itemCount > resultSet.Count AndAlso Boolean.Parse(CStr(Library.Settings.GetSetting(Of Boolean)("ValdaRex.CentralNoticias.UseCompleteLists", True))) AndAlso Not destaques = 0 Then
					'there were a filter for Destaques, and it returned less than desired number. Try without the filter
					resultSet = GetNonPagedFromDB(itemCount, destaques:=0, banners:=banners, editorias:=editorias, tagFilter:=tagFilter, startDate:=startDate, endDate:=endDate, keywords:=keywords, withImages:=withImages, checkIndex:=False)
				Else
					itemCount = resultSet.Count
				End If
				resultSet = ReplaceListChars("|", "&#124;", DirectCast(resultSet, NoticiaViewModel()))
				Return resultSet

			Catch ex As Exception
				DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.GetNonPagedFromDB", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
				resultSet = New NoticiaViewModel() {}
				Return resultSet
			Finally
				' Runs on every exit, so the empty results from the tag check and from the catch
				' are cached under this key as well.
				SaveToCache(cacheKey, resultSet, "WFCENTRAL.NEWS.FULLLIST", False)
			End Try

		End If

	End Function

	''' <summary>
	''' receives a pipe character and replaces it for  "&#124;"
	''' </summary>
	''' <param name="SourceString"></param>
	''' <param name="ReplacementString"></param>
	''' <param name="list"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Shared Function ReplaceListChars(ByVal SourceString As String, ByVal ReplacementString As String, ByVal list() As NoticiaViewModel) As NoticiaViewModel()
		' Changes the items in place and returns the same array. Running it again on the same
		' items changes nothing more, since "&#124;" contains no pipe.
		For i As Integer = 0 To list.Count - 1
			If Not String.IsNullOrWhiteSpace(list(i).Titulo) Then list(i).Titulo = list(i).Titulo.Replace(SourceString, ReplacementString)
			If Not String.IsNullOrWhiteSpace(list(i).Subtitulo) Then list(i).Subtitulo = list(i).Subtitulo.Replace(SourceString, ReplacementString)
			If Not String.IsNullOrWhiteSpace(list(i).OlhoNoticia) Then list(i).OlhoNoticia = list(i).OlhoNoticia.Replace(SourceString, ReplacementString)
			If Not String.IsNullOrWhiteSpace(list(i).Fonte) Then list(i).Fonte = list(i).Fonte.Replace(SourceString, ReplacementString)
		Next

		Return list
	End Function

	''' <summary>
	'''  Creates the cache key used to store the ID list fetched from the database
	''' </summary>
	''' <param name="itemCount"></param>
	''' <param name="destaques"></param>
	''' <param name="banners"></param>
	''' <param name="editorias"></param>
	''' <param name="tagFilter"></param>
	''' <param name="startDate"></param>
	''' <param name="endDate"></param>
	''' <param name="keywords"></param>
	''' <param name="withImages"></param>
	''' <param name="checkIndex"></param>
	''' <returns></returns>
	Private Shared Function GetCacheKey(ByVal itemCount As Integer, ByVal destaques As Integer, ByVal banners As Integer, ByVal editorias As ArrayList, ByVal tagFilter As String, ByVal startDate As Date, ByVal endDate As Date, ByVal keywords As String, ByVal withImages As Integer, ByVal checkIndex As Boolean) As String
		' Example: user 7, itemCount 5, destaques 1, banners 0, withImages 0, sections 3 and 9 and
		' nothing else set give
		' "WFCENTRAL.NEWS.LIST.USER_7.5.1.0.0.EDT_3_9.ANYTAG.ANYSTART.ANYEND.NOKEYWORDS.NOCHECKINDEX".
		' Section order matters: 9,3 gives a different key.
		Dim cacheKey As New StringBuilder("WFCENTRAL.NEWS.LIST")
		If Not ValdaRex.Management.Settings.CurrentUser Is Nothing AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 Then
			cacheKey.AppendFormat(".USER_{0}", ValdaRex.Management.Settings.CurrentUser.Id)
		Else
			cacheKey.Append(".ANONYMOUS")
		End If
		cacheKey.AppendFormat(".{0}", itemCount)
		cacheKey.AppendFormat(".{0}", destaques)
		cacheKey.AppendFormat(".{0}", banners)
		cacheKey.AppendFormat(".{0}", withImages)
		If editorias Is Nothing OrElse editorias.Count = 0 Then
			cacheKey.Append(".ALLEDT")
		Else
			cacheKey.Append(".EDT")
			For Each i As Integer In editorias
				cacheKey.AppendFormat("_{0}", i)
			Next
		End If

		If String.IsNullOrWhiteSpace(tagFilter) Then
			cacheKey.Append(".ANYTAG")
		Else
			cacheKey.AppendFormat(".{0}", tagFilter)
		End If

		If startDate <> Date.MinValue Then
			startDate = startDate.Date
			cacheKey.AppendFormat(".{0}", startDate.ToString("yyyyMMdd"))
		Else
			cacheKey.Append(".ANYSTART")
		End If

		If endDate <> Date.MinValue Then
			' The end date is keyed as the following day, so any time on the same end day maps to
			' the same key.
			endDate = endDate.Date.AddDays(1)
			cacheKey.AppendFormat(".{0}", endDate.ToString("yyyyMMdd"))
		Else
			cacheKey.Append(".ANYEND")
		End If

		If String.IsNullOrWhiteSpace(keywords) Then
			cacheKey.Append(".NOKEYWORDS")
		Else
			cacheKey.AppendFormat(".{0}", keywords)
		End If

		If checkIndex Then
			cacheKey.Append(".CHECKINDEX")
		Else
			cacheKey.Append(".NOCHECKINDEX")
		End If

		Return cacheKey.ToString
	End Function

	''' <summary>
	''' Return the full list of News.
	''' Uses a double-check lock to verify if the necessary data is already in the cache and if not, do a DB call.
	''' </summary>
	''' <returns></returns>
	Private Shared Function GetFullNewsList() As NoticiaViewModel()
		Dim cacheKey As String = "WFCENTRAL.NEWS.FULLLIST"
		Dim resultSet As NoticiaViewModel()
		resultSet = DirectCast(GetFromCache(cacheKey), NoticiaViewModel())
		' Double-checked lock: only one thread loads from the database while others wait, then
		' read the cached array.
		If resultSet Is Nothing Then
			SyncLock syncObject
				resultSet = DirectCast(GetFromCache(cacheKey), NoticiaViewModel())
				If resultSet Is Nothing Then
					resultSet = DirectCast(GetFromCache(cacheKey), NoticiaViewModel())
					If resultSet Is Nothing Then
						' Read past the DataMapper's own list cache, which saving a Noticia does not clear:
						' this list keeps its own cache under cacheKey, which ClearCache removes.
						Dim list As IEnumerable(Of NoticiaViewModel) = DBContext.ListItems(Of NoticiaViewModel)(Sort.CreateSortList("Criacao", False),
																												  Nothing,
																												  Nothing,
																												  Nothing,
																												  Nothing, Cache:=Library.CacheManagement.CacheType.NoCache)
						If Not list Is Nothing Then
							resultSet = list.ToArray
						Else
							' A null result becomes an empty array so it can still be cached and
							' is not reloaded on every call.
							resultSet = New NoticiaViewModel() {}
						End If
						SaveToCache(cacheKey, resultSet, String.Empty, True)
					End If
				End If
			End SyncLock
		End If
		Return resultSet
	End Function

	''' <summary>
	''' verifies if the itme non destaque property and filters value matches
	''' </summary>
	''' <param name="item"></param>
	''' <param name="destaques"></param>
	''' <param name="banners"></param>
	''' <returns></returns>
	Private Shared Function VerifyFilters(ByVal item As NoticiaViewModel, ByVal destaques As Integer, ByVal banners As Integer, ByVal withImages As Integer) As Boolean
		If destaques = 1 AndAlso Not item.Destaque Then Return False
		If banners = 1 AndAlso String.IsNullOrWhiteSpace(item.ImgBanner) Then Return False
		If destaques = 1 Then
			If Not item.Destaque Then Return False
		ElseIf destaques = 2 Then
			If item.Destaque Then Return False
		End If
		' withImages: 0 accepts any item, 1 only items with ImgOlho, 2 only items without it.
		If withImages = 1 Then
			If String.IsNullOrWhiteSpace(item.ImgOlho) Then Return False
		ElseIf withImages = 2 Then
			If Not String.IsNullOrWhiteSpace(item.ImgOlho) Then Return False
		End If
		If banners = 1 Then
			'only items with banner
			If String.IsNullOrWhiteSpace(item.ImgBanner) Then Return False
		ElseIf banners = 2 Then
			'only items without banner
			If Not String.IsNullOrWhiteSpace(item.ImgBanner) Then Return False
		End If

		Return True
	End Function

	Private Shared Function VerifyDates(ByVal item As NoticiaViewModel, ByVal startDate As Date, ByVal endDate As Date) As Boolean
		If startDate <> Date.MinValue AndAlso item.Criacao < startDate.Date Then Return False
		If endDate <> Date.MinValue AndAlso item.Criacao > endDate.Date.AddDays(1) Then Return False
		Return True
	End Function

	Private Shared Function VerifyTags(ByVal item As NoticiaViewModel, ByVal newsIds As List(Of Integer)) As Boolean
		If newsIds Is Nothing OrElse newsIds.Count = 0 Then Return True
		If newsIds.Contains(item.Id) Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Verifies whether the curretn item belongs to at least one of the secelted editorias
	''' </summary>
	''' <param name="item">Noticia to check</param>
	''' <param name="editorias">Collection of valid editoria Ids</param>
	''' <returns>True if item is in at least one of the informed collection. False otherwise</returns>
	''' <remarks></remarks>
	Private Shared Function VerifyEditoria(ByVal item As NoticiaViewModel, ByVal editorias As IEnumerable(Of String)) As Boolean
		' Items without any section are always excluded, even when no section filter is given.
		If String.IsNullOrWhiteSpace(item.Editorias) Then Return False
		If editorias Is Nothing Then Return True

		For i As Integer = 0 To editorias.Count - 1
			If item.Editorias.Contains(editorias.ElementAt(i)) Then Return True
		Next
		Return False
	End Function

	''' <summary>
	''' Runs after VerifyEditoria in the same AndAlso chain, so item.Editorias is never blank here.
	''' The item's own Readers take precedence. Without them, the item is visible if any of its
	''' sections grants the user a role. With neither, it stays hidden.
	''' </summary>
	Private Shared Function VerifyReader(ByVal item As NoticiaViewModel, ByVal editorias As IEnumerable(Of ValueObjects.Editoria)) As Boolean
		Dim ok As Boolean = False
		If Not String.IsNullOrWhiteSpace(item.Readers) Then
			ok = AccessManagement.Security.IsInRoles(item.Readers)
		ElseIf editorias.Any Then
			For Each edt As ValueObjects.Editoria In editorias
				If item.Editorias.Contains(String.Format(",{0},", edt.Id)) Then
					If AccessManagement.Security.IsInRoles(edt.Readers) Then
						ok = True
						Exit For
					End If
				End If
			Next
		End If
		Return ok
	End Function

	''' <summary>
	''' As the Pages field have a limitation as to its length (1500 characters)
	''' and the database field is limited to 1600 characters (if you pass a bigger string, the database won't
	''' truncate it and instead will throw an exception). We will pass to the DB only the maximum number of pages
	''' that we can fit in the field, using 1495 as a limit to make sure nothing goes awry when the database
	''' does its stuff.
	''' </summary>
	''' <param name="Pages">the PageList to verify</param>
	''' <returns>string with the pages that are allowed in the database</returns>
	Private Shared Function CheckPagesSize(ByVal Pages As String) As String
		If Pages.Length < 1495 Then
			Return Pages
		Else
			Dim Checked_Pages As String = ""
			Dim pList() As String = Pages.Split(","c)
			For i As Integer = 0 To UBound(pList)
				If Checked_Pages.Length + pList(i).Length < 1495 Then
					If Checked_Pages <> "" Then Checked_Pages &= ","
					Checked_Pages &= pList(i)
				Else
					'We have reached the limit
					Return Checked_Pages
				End If
			Next
			Return Checked_Pages
		End If
	End Function

#End Region

	''' <summary>
	''' Tags are listed and deleted under this id. A different value would no longer match tags
	''' stored under this one.
	''' </summary>
	Public Shared Function GetModuleGUID() As String
		Return "48B88648-9379-4986-BFBC-313AE5334C12"
	End Function

	''' <summary>
	''' Pega um item do banco
	''' </summary>
	''' <param name="Id"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Load(ByVal Id As Integer) As ValueObjects.Noticia
		Try
			Return DBContext.GetItem(Of ValueObjects.Noticia)(Id)
		Catch ex As Exception
			DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Noticia.Load", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
			' On failure an empty Noticia is returned, not Nothing, so callers cannot test for
			' null to detect errors.
			Return New ValueObjects.Noticia
		End Try
	End Function

	''' <summary>
	''' Deleta uma Noticia
	''' </summary>
	''' <param name="Id"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Delete(ByVal Id As Integer) As Boolean
		Try
			' The item is read first, so a failed read aborts before the folder, tags or row are
			' touched. If removing the folder or tags fails, the row remains.
			Dim Estrutura As ValueObjects.Noticia = DBContext.GetItem(Of ValueObjects.Noticia)(Id)

			'Delete Other data
			Folders.Delete(CentralNoticias.Tools.NewsPathPhysical(Id))
			Tags.Delete(CStr(Id), GetModuleGUID)
			DBContext.DeleteItem(Estrutura)
			ClearCache()
			Return True
		Catch ex As Exception
			DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Noticia.Delete", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Salva uma noticia
	''' </summary>
	''' <param name="ItemInfo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Save(ByRef ItemInfo As ValueObjects.Noticia) As Integer
		Dim methodName As String = "Create"
		Try
			' Id 0 means a new item. Any other value updates the existing row.
			If ItemInfo.Id <> 0 Then 'Atualiza
				methodName = "Update"
				DBContext.UpdateItem(ItemInfo)
			Else

				DBContext.AddItem(ItemInfo)
			End If
			'Ensure the images folder is there
			Folders.Create(CentralNoticias.Tools.NewsPathPhysical(ItemInfo.Id))

			' Public caches are cleared only when the item has a page or content and at least one
			' section. Other saves leave cached lists as they were.
			If ItemInfo.PageId > 0 OrElse Not String.IsNullOrEmpty(ItemInfo.Conteudo) Then
				'Only clear if the News is associated with a page or has content
				If ItemInfo.Editorias IsNot Nothing AndAlso ItemInfo.Editorias.Count > 0 Then
					ClearCache()
				End If
			End If

			Return ItemInfo.Id
		Catch ex As Exception
			DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Noticia." & methodName, ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
			' 0 signals failure to the caller.
			Return 0
		End Try
	End Function

#Region "Listar para uso no Admin"

	Public Shared Function ListAdm(ByRef TotalCount As Integer, ByVal PageId As Integer, ByVal PageSize As Integer, Optional ByVal Editorias As ArrayList = Nothing) As IEnumerable(Of NoticiaList)
		Dim idx As List(Of Interfaces.ISortCriteria) = Sort.CreateSortList("Criacao", False)
		Dim filtro As FilterItem = Nothing

		'Inclui validação e filtro para Editorias
		If Editorias IsNot Nothing AndAlso Editorias.Count > 0 Then
			'Adiciona Filtro para as Editorias
			filtro = Filter.CreateFilter(Expressions.CreateInFilter("Editorias.Id", Editorias))
		End If
		'pega a lista de itens e atualiza o TotalCount... o resto é pra lidar com paginação e assim/..
		If TotalCount < 1 And PageId < 2 Then
			'pega todos.. e calcula/ define o count
			'It Seems to be the first call to this method.. count everything
			Dim resultSet As IEnumerable(Of NoticiaList) = DBContext.ListItems(Of NoticiaList)(idx, filtro, Cache:=Library.CacheManagement.CacheType.NoCache)
			If Not resultSet Is Nothing Then
				TotalCount = resultSet.Count

				'Now, if necessary, get only what's on the first page
				If PageSize > 0 Then
					Return resultSet.Take(PageSize)
				End If
			End If
			Return resultSet
		Else
			'vamos pegar apenas os itens da página do page size (assumindo que o page Id também foi atualizado)
			Dim StartInd As Integer = (PageId - 1) * PageSize
			Return DBContext.ListItems(Of NoticiaList)(idx, filtro, , PageSize, StartInd, Cache:=Library.CacheManagement.CacheType.NoCache)
		End If
	End Function

	''' <summary>
	''' Listagem de Noticias por critérios diversos
	''' </summary>
	''' <param name="TotalCount">Número total de itens retornado</param>
	''' <param name="PageId">Página retorna pelo query</param>
	''' <param name="PageSize">Itens por página</param>
	''' <param name="title">filtro de titulo</param>
	''' <param name="dateCreatedStart">filtro de data de criaçao inicio</param>
	''' <param name="dateCreatedEnd">filtro de data de criaçao final</param>
	''' <param name="Editorias">Filtro de editorias</param>
	''' <returns></returns>
	Public Shared Function ListAdm(ByRef TotalCount As Integer, ByVal PageId As Integer, ByVal PageSize As Integer, ByVal title As String, ByVal dateCreatedStart As Date?, ByVal dateCreatedEnd As Date?, ByVal Editorias As ArrayList) As IEnumerable(Of NoticiaList)
		Dim idx As List(Of Interfaces.ISortCriteria) = Sort.CreateSortList("Criacao", False)
		Dim filtro As FilterItem = Nothing

		If Not String.IsNullOrWhiteSpace(title) Then
			filtro = Filter.CreateFilter(Expressions.CreateFilter("Titulo", Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", title)))
		End If

		If dateCreatedStart IsNot Nothing AndAlso dateCreatedEnd IsNot Nothing Then
			'MUDA A DATA FINAL DE ACORDO COM A DATA INICIAL
			If dateCreatedEnd.Value.Date <= dateCreatedStart.Value.Date Then dateCreatedEnd = dateCreatedEnd.Value.AddDays(1)
		End If
		If dateCreatedStart IsNot Nothing Then
			If filtro Is Nothing Then
				filtro = Filter.CreateFilter(Expressions.CreateFilter("Criacao", Interfaces.IListFilter.CompareType.GreaterThanEqual, dateCreatedStart.Value))
			Else
				' Each further condition is ANDed onto the first filter built.
				filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Criacao", Interfaces.IListFilter.CompareType.GreaterThanEqual, dateCreatedStart.Value)))
			End If
		End If
		If dateCreatedEnd IsNot Nothing Then
			If filtro Is Nothing Then
				filtro = Filter.CreateFilter(Expressions.CreateFilter("Criacao", Interfaces.IListFilter.CompareType.LessThanEqual, dateCreatedEnd.Value))
			Else
				filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Criacao", Interfaces.IListFilter.CompareType.LessThanEqual, dateCreatedEnd.Value)))
			End If
		End If

		'Inclui validação e filtro para Editorias
		If Editorias IsNot Nothing AndAlso Editorias.Count > 0 Then
			'Adiciona Filtro para as Editorias
			If filtro Is Nothing Then
				filtro = Filter.CreateFilter(Expressions.CreateInFilter("Editorias.Id", Editorias))
			Else
				filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("Editorias.Id", Editorias)))
			End If

		End If


		Dim resultSet As IEnumerable(Of NoticiaList) = DBContext.ListItems(Of NoticiaList)(idx, filtro, Cache:=Library.CacheManagement.CacheType.NoCache)

		' Reset first, so a null result reports 0 and not the caller's old count.
		TotalCount = 0
		If Not resultSet Is Nothing Then
			TotalCount = resultSet.Count
		End If
		Return resultSet
	End Function

#End Region

	''' <summary>
	''' Lista para uso no portal
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function ListNonPaged(Optional ByVal SearchEnabled As Boolean = False, Optional ByVal ItemCount As Integer = 0, Optional ByVal Destaques As Integer = 0, Optional ByVal Banners As Integer = 0, Optional ByVal Editorias As ArrayList = Nothing, Optional ByVal TagFilter As String = "", Optional ByVal StartDate As Date = Nothing, Optional ByVal EndDate As Date = Nothing, Optional ByVal Keywords As String = "", Optional ByVal WithImages As Integer = 0) As IEnumerable(Of NoticiaViewModel)
		Return GetNonPagedFromDB(ItemCount, Destaques, Banners, Editorias, TagFilter, StartDate, EndDate, Keywords, WithImages, SearchEnabled)
	End Function

	''' <summary>
	''' Lista das noticias em geral
	''' </summary>
	''' <param name="PageId"></param>
	''' <returns></returns>
	Public Shared Function ListPaged(ByRef TotalCount As Integer, ByRef PageId As Integer, PageSize As Integer, Optional ByVal SearchEnabled As Boolean = False, Optional ByVal Destaques As Integer = 0, Optional ByVal Banners As Integer = 0, Optional ByVal Editorias As ArrayList = Nothing, Optional ByVal TagFilter As String = "", Optional ByVal StartDate As Date = Nothing, Optional ByVal EndDate As Date = Nothing, Optional ByVal Keywords As String = "", Optional ByVal WithImages As Integer = 0) As IEnumerable(Of NoticiaViewModel)
		' ItemCount 0 asks for the full filtered list. TotalCount is its size before paging.
		Dim resultSet As IEnumerable(Of NoticiaViewModel) = ListNonPaged(SearchEnabled, 0, Destaques, Banners, Editorias, TagFilter, StartDate, EndDate, Keywords, WithImages)
		TotalCount = resultSet.Count
		' PageId is 1-based: page 2 of size 10 skips 10 items.
		Return resultSet.Select(Function(n) n).Skip((PageId - 1) * PageSize).Take(PageSize).ToList
	End Function

	''' <summary>
	''' INVALIDA O CACHE
	''' </summary>
	''' <remarks></remarks>
	Private Shared Sub ClearCache()
		' Removing the full list forces the next read to reload from the database.
		RemoveFromCache("WFCENTRAL.NEWS.FULLLIST")
		ExpirePublicCache()
	End Sub

End Class
