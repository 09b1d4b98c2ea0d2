Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' Acesso aos dados de Observador
''' </summary>
Public Module Observador

#Region " Métodos de Acesso a Dados "

    ''' <summary>
    ''' Retorna os dados de um Observador do cache ou do storage de acordo com o ID
    ''' </summary>
    ''' <param name="itemId">ID do Observador que está sendo acessado</param>
    ''' <returns>Objeto Observador</returns>
    Public Function GetInfo(ByVal itemId As Integer) As Objects.Observador
        Return DBContext.GetItem(Of Objects.Observador)(itemId)
    End Function

    ''' <summary>
    ''' Apaga um Observador
    ''' </summary>
    ''' <param name="itemId">Id do Observador</param>
    Public Sub Delete(ByVal itemId As Integer)
        ' The Id is passed as text together with an empty second argument.
        DBContext.DeleteItem(Of Objects.Observador)(itemId.ToString, String.Empty)
    End Sub

    ''' <summary>
    ''' Consulta os dados de uma coleção de Observadores de acordo com o ID do Processo
    ''' </summary>
    ''' <returns>Uma coleção de objetos Observador</returns>
    Public Function List(ByVal processoId As Integer) As IEnumerable(Of Objects.Observador)
        Dim f = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, processoId))
        ' Results are sorted by Nome.
        Return DBContext.ListItems(Of Objects.Observador)(Sort.CreateSortList("Nome", True), f)
    End Function

    ''' <summary>
    ''' Cria um novo Observador
    ''' </summary>
    ''' <param name="itemInfo">Objeto Obsrevador a ser criado</param>
    ''' <returns>ID do Observador que foi criado</returns>
    Public Function Create(ByRef itemInfo As Objects.Observador) As Integer
        ' AddItem fills in itemInfo.Id, and because itemInfo is passed ByRef the caller sees
        ' that Id as well as the return value.
        DBContext.AddItem(itemInfo)
        Return itemInfo.Id
    End Function

    ''' <summary>
    ''' Altera os dados de um Observador
    ''' </summary>
    ''' <param name="itemInfo">Objeto Observador a ser alterado</param>
    Public Sub Update(ByVal itemInfo As Objects.Observador)
        DBContext.UpdateItem(itemInfo)
    End Sub

#End Region

End Module
