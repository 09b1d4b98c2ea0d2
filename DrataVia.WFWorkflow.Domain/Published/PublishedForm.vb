Imports DrataVia.WFWorkflow.Objects.Published
Imports DrataVia.DataMapper

Namespace Published
    ''' <summary>
    ''' Shared data-access helpers for published form versions and for the Form records they belong
    ''' to.
    ''' </summary>
    Public Class PublishedForm

        ''' <summary>
        ''' Deleta versão do formulário publicado
        ''' </summary>
        Public Shared Sub Delete(id As Integer)
            ' Delete formulario
            DBContext.DeleteItem(DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Published.PublishedForm)(id, , , DrataVia.Library.CacheManagement.CacheType.OneHour))
        End Sub

        '''<summary>
        '''Lista de versões de um formulário
        '''</summary>
        '''<param name="formId">Id do formulário</param>
        Public Shared Function ListVersions(formId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Published.PublishedForm)
            Dim filtro = Filter.CreateFilter(DataMapper.Expressions.CreateFilter("FormId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, formId))

            ' Versions come back ordered by Id, not by Version number.
            Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Published.PublishedForm)(Sort.CreateSortList("Id"), filtro)
        End Function

        '''<summary>
        '''Retorna um formulário pelo número da versão
        '''</summary>
        '''<param name="formId">Id do formulário</param>
        '''<param name="version">Versão do formulário</param>
        '''<returns>Formulário publicado</returns>
        Public Shared Function GetByVersion(formId As Integer, version As Integer) As DrataVia.WFWorkflow.Objects.Published.PublishedForm
            ' Both FormId and Version must match. The result is cached for one hour.
            Return DBContext.FindItem(Of DrataVia.WFWorkflow.Objects.Published.PublishedForm)(New Dictionary(Of String, String) From {{"FormId", formId.ToString}, {"Version", version.ToString}}, , , DrataVia.Library.CacheManagement.CacheType.OneHour)
        End Function

        '''<summary>
        '''Return published form
        '''</summary>
        '''<param name="id">Published form Id</param>
        '''<returns>Published form</returns>
        Public Shared Function GetById(id As Integer) As DrataVia.WFWorkflow.Objects.Published.PublishedForm
            Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Published.PublishedForm)(id, , , DrataVia.Library.CacheManagement.CacheType.OneHour)
        End Function


        ''' <summary>
        ''' Lista de formulários publicados
        ''' </summary>
        ''' <returns>Lista com informações do formulário</returns>
        Public Shared Function ListForms() As IEnumerable(Of DrataVia.WFWorkflow.Objects.Published.Form)
            ' Lists Form records, not published versions, ordered by Id.
            Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Published.Form)(Sort.CreateSortList("Id"))
        End Function

        ''' <summary>
        ''' Retorna id da área do formulário publicado
        ''' </summary>
        ''' <param name="formId">Id do formulário</param>
        ''' <returns>Id da área</returns>
        Public Shared Function GetArea(formId As Integer) As Integer
            ' Reads AreaId from the Form record, not from a published version, so formId here is a
            ' Form Id.
            Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Published.Form)(formId, , , DrataVia.Library.CacheManagement.CacheType.OneHour).AreaId
        End Function

        '''<summary>
        '''Set comment for published form
        '''</summary>
        '''<param name="formId">Form Id</param>
        '''<param name="version">Form version</param>
        Public Shared Function SaveComment(formId As Integer, version As Integer, comment As String) As Boolean
            ' Any exception from the lookup, the assignment or the update is caught and reported
            ' only as False, so callers get no error detail.
            Try

                Dim Frm = GetByVersion(formId, version)
                Frm.Comment = comment
                DBContext.UpdateItem(Frm)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
