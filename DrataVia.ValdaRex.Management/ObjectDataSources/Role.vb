' Supplies paged, sorted role lists and matching counts for a data-bound grid, scoped to one
' portal owner and optionally narrowed by name. Both methods build the same filter and hand it to
' RoleManager.RoleManagement, which does the listing and the counting. A change to the filter in
' one method belongs in the other.
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.Sort
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Objects.Interfaces


Namespace ObjectDataSources

    Public Class Role
        
        ''' <summary>
        ''' The sort expression is parsed as in the other data sources: "Role.Name DESC" yields
        ''' column Name, descending. A blank result, including whitespace, falls back to Name.
        ''' </summary>
        Public Function GetItems(ByVal Column As String, ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, Name As String, PortalId As Integer) As IEnumerable(Of IRole)

            Dim SortColumn As String
            Dim Ascending As Boolean = True
            If Column.LastIndexOf(".") <> -1 Then
                Column = Column.Substring(Column.LastIndexOf(".") + 1)
            End If
            If Column.LastIndexOf(" ") <> -1 Then
                Dim parts() As String = Column.Split(" "c)
                SortColumn = parts(0)
                If parts(1) = "DESC" Then
                    Ascending = False
                End If
            Else
                SortColumn = Column
            End If
            If String.IsNullOrWhiteSpace(SortColumn) Then
                SortColumn = "Name"
            End If
            ' Name is appended as an ascending tie-breaker unless it is already the primary
            ' column, which keeps page boundaries stable.
            Dim sorts As List(Of ISortCriteria) = Sort.CreateSortList(SortColumn, Ascending)
            If SortColumn <> "Name" Then
                sorts.Add(Sort.CreateSortCriteria("Name", True))
            End If
            
            Dim f As FilterItem
            
            ' Starts from an In filter on the three ids in the semicolon-separated list, with the
            ' last flag True. User.GetFilter passes False to this call to keep only the listed
            ' ids.
            f = Filter.CreateFilter(Expressions.CreateInFilter("Id", "0;-2;-6", ";", True))
            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.Equal, PortalId)))
            If Not String.IsNullOrWhiteSpace(Name) Then
                ' The trimmed name is wrapped in wildcards for a contains match, so " adm "
                ' matches any role whose name contains "adm".
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.Like, $"%{Name.Trim()}%")))
            End If

            Dim tempDataSource = RoleManager.RoleManagement.ListRoles(sorts, f, MaximumRows, StartRowIndex)
            ' A null result from the manager becomes an empty list, so the bound control always
            ' receives a sequence.
            If tempDataSource Is Nothing = True Then
                Return New List(Of IRole)
            Else
                Return tempDataSource
            End If
            
        End Function

        Public Function CountItems(PortalId As Integer, Name As String) As Integer

            Dim f As FilterItem
            
            ' These conditions must stay the same as in GetItems so the count matches the listed
            ' rows.
            f = Filter.CreateFilter(Expressions.CreateInFilter("Id", "0;-2;-6", ";", True))
            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Owner", IListFilter.CompareType.Equal, PortalId)))
            If Not String.IsNullOrWhiteSpace(Name) Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.Like, $"%{Name.Trim()}%")))
            End If


            Return RoleManager.RoleManagement.CountRoles(f)
            
        End Function

    End Class

End Namespace
