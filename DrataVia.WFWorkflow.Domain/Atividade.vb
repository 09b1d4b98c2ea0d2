' Stores and queries the activities of a process. Create and Update normalize the name, reject
' duplicate attachment aliases, write the record, and then clear the attachment context for its
' process. Update also deletes attachments that were dropped since the stored version. Delete
' clears that context before deleting. Lookups work by Id, by process plus Identifier or PartId,
' or by Identifier alone. List joins its optional process, module and alias filters with AND.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain.Context
Imports DrataVia.Library.CacheManagement

Public Module Atividade

    ''' <summary>
    ''' Get Atividade by Id
    ''' </summary>
    Public Function GetInfo(itemId As Integer) As Objects.Atividade
        Return DBContext.GetItem(Of Objects.Atividade)(itemId)
    End Function

    Public Sub Delete(itemId As Integer)

        ' Obtém o ProcessoId para limpeza do contexto
        Dim item = Atividade.GetInfo(itemId)
        ' The context is cleared only when the record is found, but the delete is attempted either
        ' way.
        If item IsNot Nothing Then
            Tools.ContextManager.ClearAttachmentContext(item.ProcessoId)
        End If

        ' Remove a entidade, sem testar dependencias, pois os trechos do legado não tem relations implementadas
        DBContext.DeleteItem(Of Objects.Atividade)(itemId.ToString, String.Empty)
    End Sub

    ''' <summary>
    ''' List Atividades
    ''' </summary>
    Public Function List(Optional processoId As Integer = 0, Optional aliasAnexo As String = "", Optional moduloGuid As String = "", Optional preloadProperties As List(Of String) = Nothing) As IEnumerable(Of Objects.Atividade)

        Dim sortList As New List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria)
        sortList.Add(Sort.CreateSortCriteria("Nome", True))

        ' When no argument narrows the list, the filter stays Nothing and ListItems receives no
        ' filter.
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = Nothing
        ' A processoId of 0 means no process filter.
        If processoId <> 0 Then
            filterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processoId))
        End If

        If Not String.IsNullOrWhiteSpace(moduloGuid) Then
            Dim moduleInfo = Modulo.GetInfobyGuid(moduloGuid)
            ' An unknown module guid returns Nothing rather than an empty sequence, so callers
            ' must check for Nothing.
            If moduleInfo Is Nothing Then
                Return Nothing
            End If
            Dim moduleFilter = Filter.CreateFilter(Expressions.CreateFilter("ModuloId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, moduleInfo.Id))
            ' Whichever filter is built first becomes the root, and later filters are added to its
            ' AndFilter.
            If filterItem Is Nothing Then
                filterItem = moduleFilter
            Else
                filterItem.AndFilter.Add(moduleFilter)
            End If
        End If

        ' Atividades com anexos com o aliasAnexo
        If Not String.IsNullOrWhiteSpace(aliasAnexo) Then
            ' Gera o filtro
            Dim filtroAnexo As DataMapper.DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Anexos.AliasAnexo", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, aliasAnexo))

            ' The alias filter reaches into the Anexos collection, so it keeps the activities that
            ' have an attachment with this alias.
            If filterItem Is Nothing Then
                filterItem = filtroAnexo
            Else
                filterItem.AndFilter.Add(filtroAnexo)
            End If

        End If

        ' preloadProperties is passed positionally after three omitted optional arguments.
        Return DBContext.ListItems(Of Objects.Atividade)(sortList, filterItem, , , , preloadProperties)
    End Function

    ''' <summary>
    ''' Get information by Identifier
    ''' </summary>
    ''' <param name="identifier">Identifier of the Atividade</param>
    ''' <returns>Atividade Object</returns>
    ''' <remarks></remarks>
    Public Function GetInfobyGuid(processoId As Integer, identifier As String) As Objects.Atividade
        Dim filter As New Dictionary(Of String, String)
        ' The filter dictionary holds strings, so the process Id is converted to text.
        filter.Add("ProcessoId", CType(processoId, String))
        filter.Add("Identifier", identifier)
        Return DBContext.FindItem(Of Objects.Atividade)(filter, Nothing, Nothing, CacheType.CloneOnRead)
    End Function

    Public Function GetInfo(processoId As Integer, partId As Integer) As Objects.Atividade
        Dim filter As New Dictionary(Of String, String)
        filter.Add("ProcessoId", CType(processoId, String))
        filter.Add("PartId", CType(partId, String))
        Return DBContext.FindItem(Of Objects.Atividade)(filter, Nothing, Nothing, CacheType.CloneOnRead)
    End Function

    ''' <summary>
    ''' Get information by Identifier
    ''' </summary>
    ''' <param name="identifier">Identifier of the Atividade</param>
    ''' <returns>Atividade Object</returns>
    ''' <remarks></remarks>
    Public Function GetInfoByIdentifier(identifier As String) As Objects.Atividade
        ' Unlike GetInfobyGuid, this lookup is not limited to one process.
        Return DBContext.FindItem(Of Objects.Atividade)("Identifier", identifier, Nothing, Nothing, CacheType.CloneOnRead)
    End Function


    ''' <summary>
    ''' Add new Atividade
    ''' </summary>
    ''' <returns>Allocated Atividade Id</returns>
    Public Function Create(ByRef ItemInfo As Objects.Atividade) As Integer
        ' Both checks run before AddItem, so a duplicate alias throws before anything is written.
        ClearNames(ItemInfo)
        TestAttachment(ItemInfo)

        ' insert object in database
        DBContext.AddItem(Of Objects.Atividade)(ItemInfo)
        Tools.ContextManager.ClearAttachmentContext(ItemInfo.ProcessoId)
        Return ItemInfo.Id
    End Function

    ''' <summary>
    ''' Update Atividade information in database
    ''' </summary>
    Public Sub Update(ByRef ItemInfo As Objects.Atividade)
        ClearNames(ItemInfo)
        TestAttachment(ItemInfo)
        ' RemoveOrphans must run before UpdateItem, because it compares the incoming attachments
        ' with the stored ones.
        RemoveOrphans(ItemInfo)
        DBContext.UpdateItem(Of Objects.Atividade)(ItemInfo)
        Tools.ContextManager.ClearAttachmentContext(ItemInfo.ProcessoId)
    End Sub

    ''' <summary>
    ''' Protects bracketed text from ClearNameValues. The enclosed content is swapped for "___" and
    ''' restored afterwards, so it passes through unchanged as long as ClearNameValues keeps "___".
    ''' </summary>
    Private Sub ClearNames(ByRef ItemInfo As Objects.Atividade)
        ' Obtêm qualquer string entre colchetes que esteja na descrição
        '   Se tem espaço... Os "[" e "]" são reservados
        '   Se é uma string válida
        Dim auxStr As String = String.Empty
        ' Only the first "[" is checked against the first "]". A name such as "a]b[c" is left
        ' without protection.
        If ItemInfo.Nome.Contains("[") AndAlso ItemInfo.Nome.Contains("]") AndAlso (ItemInfo.Nome.IndexOf("[") < ItemInfo.Nome.IndexOf("]")) Then
            auxStr = DrataVia.Library.Text.GetEnclosedContent(ItemInfo.Nome, "[", "]")
            ItemInfo.Nome = ItemInfo.Nome.Replace(auxStr, "___")
        End If

        ItemInfo.Nome = DrataVia.WFWorkflow.Domain.Tools.Dados.ClearNameValues(ItemInfo.Nome)

        If Not String.IsNullOrWhiteSpace(auxStr) Then
            ItemInfo.Nome = ItemInfo.Nome.Replace("___", auxStr)
        End If
    End Sub

    ''' <summary>
    ''' A blank alias counts as "|ITEMID|", so two attachments with blank aliases collide. For
    ''' example, aliases "doc", "", "" throw on the third. When Anexos is Nothing, no check is made.
    ''' </summary>
    Private Sub TestAttachment(ItemInfo As Objects.Atividade)
        If ItemInfo.Anexos IsNot Nothing Then
            Dim aux As New List(Of String)
            For Each item In ItemInfo.Anexos.Select(Function(a) a.AliasAnexo)
                If String.IsNullOrWhiteSpace(item) Then item = "|ITEMID|"
                If aux.Contains(item) Then Throw New Exception($"The activity {ItemInfo.Nome} has duplicated attachment names :{item} !")
                aux.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stored attachments whose Id no longer appears in the incoming Anexos list are deleted.
    ''' </summary>
    Private Sub RemoveOrphans(ItemInfo As Objects.Atividade)
        ' Loads the last version of the object before changing it and delete orphan objects
        Dim lastItem = Atividade.GetInfo(ItemInfo.Id)
        For Each item In lastItem.Anexos
            If ItemInfo.Anexos.Where(Function(a) a.Id = item.Id).Any = False Then
                DBContext.DeleteItem(Of Objects.AtividadeAnexo)(item)
            End If
        Next

    End Sub

End Module
