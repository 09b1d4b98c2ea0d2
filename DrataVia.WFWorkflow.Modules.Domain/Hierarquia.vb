' Persists Hierarquia records, which carry ProcessoId, AtividadeId and Parent fields, and queries
' them by those fields. List turns its arguments into one AND filter and reads it with
' CacheType.NoCache. GetRelated uses List to fetch an activity's entry under a given parent, and
' throws when there is none. Create returns Codigo rather than AtividadeId.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module Hierarquia

    Public Function GetInfo(ByVal itemId As Integer) As Objects.Hierarquia

        Dim ItemInfo As Objects.Hierarquia = DBContext.GetItem(Of Objects.Hierarquia)(itemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal ItemId As Integer)

        DBContext.DeleteItem(Of Objects.Hierarquia)(ItemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.Hierarquia) As Integer
        DBContext.AddItem(Of Objects.Hierarquia)(ItemInfo)

        Return ItemInfo.Codigo
    End Function

    Public Function GetRelated(ByVal processoId As Integer, atividadeId As Integer, parentId As Integer) As Objects.Hierarquia
        ' Passing parentsOnly False stops a parentId of 0 from turning into a Parent = 0 filter.
        ' When several rows match, only the first is returned.
        Dim result = List(processoId, atividadeId, parentId, False)
        If result.Count = 0 Then
            Throw New Exception($"Hierarchy related item not found for activity {atividadeId}. ParentId : {parentId}")
        End If
        Return result(0)
    End Function

    ''' <summary>
    ''' The filter always includes ProcessoId. It adds AtividadeId unless that argument is -1. It
    ''' adds Parent equal to parentId when parentId is positive, or Parent = 0 when parentsOnly is
    ''' set. For example, List(5) filters on ProcessoId 5 and Parent 0, while List(5, 7, 0, False)
    ''' filters on ProcessoId 5 and AtividadeId 7 at any Parent.
    ''' </summary>
    Public Function List(ByVal processoId As Integer, Optional ByVal atividadeId As Integer = -1, Optional ByVal parentId As Integer = 0, Optional parentsOnly As Boolean = True) As IEnumerable(Of Objects.Hierarquia)
        Dim f As DrataVia.DataMapper.DMPAttributes.FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", Nothing, processoId, True))

        If (atividadeId <> -1) Then
            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AtividadeId", Nothing, atividadeId, True)))
        End If

        If (parentId > 0) Then
            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Parent", Nothing, parentId, True)))
        ElseIf parentsOnly Then
            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Parent", Nothing, 0, True)))
        End If

        Dim result = DBContext.ListItems(Of Objects.Hierarquia)(Nothing, f, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
        Return result
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.Hierarquia)

        DBContext.UpdateItem(Of Objects.Hierarquia)(ItemInfo)

    End Sub
End Module
