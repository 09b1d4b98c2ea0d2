Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.CacheManagement

Public Module Decisao

    ''' <summary>
    ''' Get Decisao by Id
    ''' </summary>
    Public Function GetInfo(itemId As Integer) As Objects.Decisao
        ' Unlike the other GetInfo functions in these modules, this read asks for CloneOnRead.
        Return DBContext.GetItem(Of Objects.Decisao)(itemId, Nothing, Nothing, CacheType.CloneOnRead)
    End Function

    ''' <summary>
    ''' Delete Decisao information
    ''' </summary>
    Public Sub Delete(itemId As Integer)
        ' Delete Instance of object
        DBContext.DeleteItem(Of Objects.Decisao)(itemId.ToString, String.Empty)
    End Sub

    ''' <summary>
    ''' List Decisao
    ''' </summary>
    Public Function List(etapaId As Integer) As IEnumerable(Of Objects.Decisao)
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("Etapa.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaId))
        ' Both lists are ordered by Ordem.
        Return DBContext.ListItems(Of Objects.Decisao)(Sort.CreateSortList("Ordem", True), filterItem)
    End Function

    ''' <summary>
    ''' List all Decisoes of a given process
    ''' </summary>
    Public Function ListAll(processId As Integer) As IEnumerable(Of Objects.Decisao)
        ' This matches through Etapa, so it covers the decisions of every step in the process.
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("Etapa.ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processId))
        Return DBContext.ListItems(Of Objects.Decisao)(Sort.CreateSortList("Ordem", True), filterItem)
    End Function

    ''' <summary>
    ''' Add new Decisao
    ''' </summary>
    ''' <returns>Allocated Decisao Id</returns>
    Public Function Create(ByRef itemInfo As Objects.Decisao) As Integer
        ' The name is cleaned before the write in both Create and Update, so the stored name is
        ' the cleaned one.
        ClearNames(itemInfo)
        ' insert object in database
        DBContext.AddItem(Of Objects.Decisao)(itemInfo)

        Return itemInfo.Id
    End Function

    ''' <summary>
    ''' Update Decisao information in database
    ''' </summary>
    Public Sub Update(ByRef itemInfo As Objects.Decisao)
        ClearNames(itemInfo)
        ' update info on database
        DBContext.UpdateItem(Of Objects.Decisao)(itemInfo)
    End Sub

    Private Sub ClearNames(ByRef ItemInfo As Objects.Decisao)
        ' Unlike Atividade, no bracketed part is protected here. The whole name goes through
        ' ClearNameValues.
        ItemInfo.Nome = DrataVia.WFWorkflow.Domain.Tools.Dados.ClearNameValues(ItemInfo.Nome)
    End Sub

End Module
