' Data access for Feriado entries through DataMapper, with GetInfo and List reading through the
' second-level cache. List keeps rows whose LocalId is 0 or the given locality, sorts them by Mes
' then Dia, and can narrow them by day, month and year. A year filter also accepts rows stored
' with Ano 0.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataMapper

Public Module Feriado

    Public Function GetInfo(ByVal ItemId As Integer) As DrataVia.WFWorkflow.Objects.Feriado
        Return DataMapper.GetItem(Of DrataVia.WFWorkflow.Objects.Feriado)(ItemId, Nothing, Nothing, CacheType.SecondLevel)
    End Function

    Public Sub Delete(ByVal ItemId As Integer)
        DataMapper.DeleteItem(Of DrataVia.WFWorkflow.Objects.Feriado)(ItemId.ToString)
    End Sub

    ''' <summary>
    ''' Returns the Id found on the object after AddItem, so it reflects whatever AddItem sets.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Feriado) As Integer
        DataMapper.AddItem(Of DrataVia.WFWorkflow.Objects.Feriado)(ItemInfo)
        Return ItemInfo.Id
    End Function
    Public Sub Update(ByVal ItemInfo As DrataVia.WFWorkflow.Objects.Feriado)
        DataMapper.UpdateItem(Of DrataVia.WFWorkflow.Objects.Feriado)(ItemInfo)
    End Sub

    Public Function List(ByVal localidadeId As Integer, Optional ByVal dia As Int16 = -1, Optional ByVal mes As Int16 = -1, Optional ByVal ano As Int16 = -1) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Feriado)
        ' Mes is the primary sort key and Dia the secondary one, both built with the False flag.
        Dim sortList As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList("Mes", False)
        sortList.Add(DataMapper.Sort.CreateSortCriteria("Dia", False))
        ' This is an In filter over the ";"-separated list "0;" & id. For example, localidadeId 12
        ' gives "0;12", so rows with LocalId 0 appear in every locality's result.
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateInFilter("LocalId", "0;" & localidadeId, ";"))
        ' -1 is the "not given" sentinel for dia, mes and ano; any other value, including 0, adds
        ' an equality condition.
        If dia <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Dia", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, dia)))
        End If
        If mes <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Mes", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, mes)))
        End If
        ' The year condition is its own OR group (Ano = ano OR Ano = 0), ANDed into the main
        ' filter. For example, ano N matches rows with Ano N as well as rows with Ano 0. 0S is a
        ' Short literal, which matches the Int16 parameter type.
        If ano <> -1 Then
            Dim anoFilter As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Ano", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ano))
            anoFilter.OrFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Ano", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, 0S)))
            filterItem.AndFilter.Add(anoFilter)
        End If
        Return DataMapper.ListItems(Of DrataVia.WFWorkflow.Objects.Feriado)(sortList, filterItem, Nothing, 0, 0, Nothing, True, CacheType.SecondLevel)
    End Function

End Module
