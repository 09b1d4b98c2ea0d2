' Lists the users attached to an item process and looks up a single user, both from the DataMapper
' context. List loads every user row from the application cache, drops the ids the caller already
' holds, and returns fresh copies stamped with the given itemProcessId. GetUser queries one user
' by id through the thread cache.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects

Namespace Listagens
    Public Module UsuariosItemProcesso

        Public Function List(itemProcessId As Integer, prefixText As String, ParamArray addedItems As String()) As IEnumerable(Of Objects.Listagem.UsuariosItemProcesso)

            Dim filterItem As FilterItem = Nothing

            ' The Nothing filter loads every row, so itemProcessId plays no part in the query and
            ' the same cached set serves every process.
            Dim permissions = DBContext.ListItems(Of Objects.Listagem.UsuariosItemProcesso)(Nothing, filterItem, Nothing, 0, 0, Nothing, True, CacheType.ApplicationCache)

            Dim listToReturn As New List(Of DrataVia.WFWorkflow.Objects.Listagem.UsuariosItemProcesso)


            If permissions IsNot Nothing AndAlso permissions.Any Then
                ' addedItems holds ids as text, and each UserId goes through CStr before an exact
                ' match, so "7" excludes user 7 but " 7" does not.
                If addedItems IsNot Nothing AndAlso addedItems.Any Then
                    For Each item In permissions
                        If Not addedItems.Contains(CStr(item.UserId)) Then listToReturn.Add(item)
                    Next

                Else
                    listToReturn.AddRange(permissions)
                End If
            End If

            ' When nothing remains, the empty list built above is returned, so callers never
            ' receive Nothing.
            If listToReturn IsNot Nothing AndAlso listToReturn.Any Then
                ' The cached rows are shared, so each returned user is a copy that carries itemProcessId.
                listToReturn = (From item In listToReturn Select New Objects.Listagem.UsuariosItemProcesso With {.ItemProcessId = itemProcessId, .UserId = item.UserId, .UserFullName = item.UserFullName, .UserMail = item.UserMail}).ToList
            End If

            Return listToReturn

        End Function


        Public Function GetUser(UserId As Integer) As Objects.Listagem.UsuariosItemProcesso

            ' The filter is an equality match on UserId.
            Dim filterItem As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("UserId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, UserId, True))

            ' Unlike List, this read goes through the thread cache.
            Dim permissions = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Listagem.UsuariosItemProcesso)(Nothing, filterItem, Nothing, 0, 0, Nothing, True, CacheType.ThreadCache)

            ' Returns Nothing when no row matches, or the first row in returned order if several
            ' do.
            Return permissions.FirstOrDefault

        End Function

    End Module
End Namespace
