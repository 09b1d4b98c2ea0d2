' Manages form configuration records. It looks them up by id or by the "Apelido" alias, lists them
' sorted by title for all forms or for one area, saves them with editor and edit-time stamping,
' and deletes them. A plain update is also provided for undoing a pending change. Both write paths
' clear the cache entry kept for the Formulario type under the record's Id after writing. Single
' lookups use the Identity cache type, while listings use the Site cache type and are copied to
' arrays.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement

Public Class FormConfigManager

    Public Shared Function GetInfo(formId As Integer) As Objects.FormularioConfig
        Return DBContext.GetItem(Of Objects.FormularioConfig)(formId, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Identity)
    End Function

    Public Shared Function GetByAlias(formAlias As String) As Objects.FormularioConfig
        Return DBContext.FindItem(Of Objects.FormularioConfig)("Apelido", formAlias, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Identity)
    End Function

    Public Shared Sub Save(ByRef formInfo As Objects.FormularioConfig)
        ' The editor is stamped only when CurrentUser is set; otherwise the Editor value already
        ' on the record stays.
        If (UserInfoManager.CurrentUser IsNot Nothing) Then
            formInfo.Editor = UserInfoManager.CurrentUser.Id
        End If
        formInfo.DataEdicao = Now
        ' An Id of 0 marks a record not yet stored, so it is added; any other Id updates the
        ' existing row.
        If (formInfo.Id = 0) Then
            DBContext.AddItem(formInfo, Nothing)
        Else
            DBContext.UpdateItem(formInfo, Nothing)
        End If
        DBContext.ClearItemCache(GetType(Objects.Formulario), formInfo.Id.ToString(), Nothing, Nothing)
    End Sub

    Public Shared Sub RollBackUpdate(formInfo As Objects.FormularioConfig)
        'Esta funcao eh usada em caso de ter sido feita solicitacao de alteracao de um formulario ja publicado, mas o usuario cancelou a inclusao a lista de aprovacao
        'Neste caso deve ser feito um update da tabela, mas sem o processamento de auditoria
        DBContext.UpdateItem(formInfo, Nothing)
        ' Unlike Save, Editor and DataEdicao are not touched here, so the values already on
        ' formInfo are written back unchanged.
        DBContext.ClearItemCache(GetType(Objects.Formulario), formInfo.Id.ToString(), Nothing, Nothing)
    End Sub

    Public Shared Function ListAll() As IEnumerable(Of Objects.FormularioConfig)
        Return DBContext.ListItems(Of Objects.FormularioConfig)(Sort.CreateSortList("Titulo", True), Nothing, Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Site).ToArray()
    End Function

    Public Shared Function List(areaId As Integer) As IEnumerable(Of Objects.FormularioConfig)
        Return DBContext.ListItems(Of Objects.FormularioConfig)(Sort.CreateSortList("Titulo", True), Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equal, areaId, True)), Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Site).ToArray()
    End Function

    Public Shared Sub Del(formId As Integer)
        DBContext.DeleteItem(GetInfo(formId), Nothing, False)
    End Sub

End Class
