' Publishes snapshots of a workflow process as numbered versions and reads them back. Add builds
' each snapshot from three sources: the exported process definition, the next version number from
' GetLastVersion, and a JSON dependency summary from GetDependencies, which walks the process
' steps and activities. Rows are stored and found by process id and version through DBContext.
' SaveComment edits an existing row and reports failure as False instead of throwing.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Published
Imports DrataVia.Objects
Imports Newtonsoft.Json
Imports DrataVia.AccessManagement

Namespace Published
    Public Class PublishedProcess

        ''' <summary>
        ''' Does nothing unless the process is both Ativo and Edicao. The catch only rethrows, so
        ''' any failure from the export, the lookups or the insert reaches the caller unchanged.
        ''' </summary>
        Public Shared Sub Add(iteminfo As Objects.Processo)
            Try
                If iteminfo.Ativo AndAlso iteminfo.Edicao Then
                    ' Version is one above the value GetLastVersion returns, so a process with no
                    ' published rows gets version 1. PublishedAt uses local server time, and
                    ' UserId is the current logged-in user.
                    Dim publishedItem = New Objects.Published.PublishedProcess With {
                        .ProccessId = iteminfo.Id,
                        .Version = GetLastVersion(iteminfo.Id) + 1,
                        .Wex = Export.ExportarWex(iteminfo.Id),
                        .Dependencies = GetDependencies(iteminfo.Id),
                        .PublishedAt = DateTime.Now,
                        .UserId = AdvancedManagement.UserInfoManager.CurrentUser.Id
                    }
                    DBContext.AddItem(publishedItem)
                End If

            Catch ex As Exception
                Throw

            End Try
        End Sub

        Public Shared Sub Delete(id As Integer)
            DBContext.DeleteItem(DBContext.GetItem(Of Objects.Published.PublishedProcess)(id))
        End Sub

        Public Shared Function ListVersions(processId As Integer) As IEnumerable(Of Objects.Published.PublishedProcess)
            Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProccessId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processId, True))
            Return DBContext.ListItems(Of Objects.Published.PublishedProcess)(DataMapper.Sort.CreateSortList("Id"), filterItem)
        End Function

        Public Shared Function GetByVersion(processId As Integer, version As Integer) As Objects.Published.PublishedProcess
            Return DBContext.FindItem(Of Objects.Published.PublishedProcess)(New Dictionary(Of String, String) From {{"ProccessId", processId.ToString()}, {"Version", version.ToString()}})
        End Function

        Public Shared Function GetById(id As Integer) As Objects.Published.PublishedProcess
            Return DBContext.FindItem(Of Objects.Published.PublishedProcess)("Id", id.ToString())
        End Function

        ''' <summary>
        ''' Returns the Version of the first row in this process's list sorted by Id with the False
        ''' flag, or 0 when the process has no published rows.
        ''' </summary>
        Private Shared Function GetLastVersion(processId As Integer) As Integer
            Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProccessId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processId, True))
            Dim items = DBContext.ListItems(Of Objects.Published.PublishedProcess)(DataMapper.Sort.CreateSortList("Id", False), filterItem)
            Dim item = items.FirstOrDefault()
            If item Is Nothing Then
                Return 0
            Else
                Return item.Version
            End If
        End Function

        ''' <summary>
        ''' Builds the JSON dependency summary stored with each version. Manager entries from every
        ''' step feed Users. Activities are split by ModuloId into Forms (24), WebServices (32),
        ''' RestApis (38) and Procedures (17), and each list is deduplicated.
        ''' </summary>
        Private Shared Function GetDependencies(processId As Integer) As String
            Dim lstUsers = New List(Of String)()
            Dim lstGroups = New List(Of String)()
            Dim lstSteps = EtapaProcesso.List(processId)

            Dim userArray As String()

            For Each etapa As Objects.EtapaProcesso In lstSteps
                ' Gestores is a semicolon list. Blank entries and "u0" are skipped, entries
                ' starting with "u" are treated as user ids, and all others as role ids.
                userArray = etapa.Gestores.Split(";"c)

                For Each valor As String In userArray
                    If Not String.IsNullOrWhiteSpace(valor) AndAlso valor <> "u0" Then
                        If valor.StartsWith("u") Then
                            ' Replace removes every "u" in the entry, so "u15" becomes "15" for
                            ' the user lookup. Role names from the other branch go into the same
                            ' Users list as user full names.
                            Dim usr = UserManager.FindUser("Id", valor.Replace("u", ""))
                            lstUsers.Add(usr.FullName)
                        Else
                            Dim role = DrataVia.AccessManagement.RoleManager.RoleManagement.FindRole("Id", valor)
                            lstUsers.Add(role.Name)
                        End If
                    End If
                Next
            Next

            Dim lstActivities = Atividade.List(processId, "", "", Nothing)

            Dim dependency = New PublishedProcessDependency() With {
                            .Users = lstUsers.Distinct().ToList(),
                            .Forms = (From ativ In lstActivities Where ativ.ModuloId = 24 Select (GetFormName(ativ.Nome))).Distinct().ToList(),
                            .WebServices = (From ativ In lstActivities Where ativ.ModuloId = 32 Select (ativ.Nome)).Distinct().ToList(),
                            .RestApis = (From ativ In lstActivities Where ativ.ModuloId = 38 Select (ativ.Nome)).Distinct().ToList(),
                            .Procedures = (From ativ In lstActivities Where ativ.ModuloId = 17 Select (ativ.Nome)).Distinct().ToList()
                        }

            Return JsonConvert.SerializeObject(dependency)
        End Function

        ''' <summary>
        ''' Appends the Version of the last row in the list sorted by Version. For example, if that
        ''' row has Version 3, "Cadastro" becomes "Cadastro.v3". With no published form of that
        ''' Apelido, the plain name is returned.
        ''' </summary>
        Private Shared Function GetFormName(name As String) As String
            Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Apelido", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, name, True))
            Dim items = DBContext.ListItems(Of Objects.Published.PublishedForm)(DataMapper.Sort.CreateSortList("Version"), filterItem)
            If items IsNot Nothing AndAlso items.Any() Then
                Return $"{name}.v{items.LastOrDefault().Version}"
            Else
                Return name
            End If
        End Function

        ''' <summary>
        ''' The first argument is passed to GetByVersion as the process id. Any exception, including
        ''' one caused by a missing version row, is swallowed and yields False.
        ''' </summary>
        Public Shared Function SaveComment(formId As Integer, version As Integer, comment As String) As Boolean
            Try
                Dim publishedItem = GetByVersion(formId, version)
                publishedItem.Comment = comment
                DBContext.UpdateItem(publishedItem)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class
End Namespace
