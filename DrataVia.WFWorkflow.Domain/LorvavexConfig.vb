' Reads and writes LorvavexConfig rows through DBContext, filtering every query by ConfigType and
' reading with CacheType.NoCache, so callers that cache, such as PopUpConfig, get stored values.
' SaveInfo is an upsert keyed on type and id, and GetNextId derives new ids from the rows already
' stored.
Imports System.ComponentModel.Composition
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

Public module LorvavexConfig
    Function GetInfo(ByVal configType As String, ByVal configId As Integer) As Objects.LorvavexConfig
        Return DBContext.FindItem(Of Objects.LorvavexConfig)(New Dictionary(Of String, String) From {{"ConfigType", configType}, {"ConfigId", configId}}, Nothing, Nothing, CacheManagement.CacheType.NoCache)
    End Function

    Sub DeleteInfo(ByVal configType As String, ByVal itemId As Integer)
        ' Exits without error when no row matches, so deleting an unknown id does nothing.
        Dim itemInfo = GetInfo(configType, itemId)
        If (itemInfo Is Nothing) Then
            Exit Sub
        End If
        DBContext.DeleteItem(itemInfo, Nothing, False)
    End Sub

    ''' <summary>
    ''' If a row with the same type and id exists, its Id is copied onto itemInfo so UpdateItem
    ''' targets that row; otherwise the row is added.
    ''' </summary>
    Public Sub SaveInfo(ByRef itemInfo As Objects.LorvavexConfig)
        Dim previousItem = GetInfo(itemInfo.ConfigType, itemInfo.ConfigId)

        If (previousItem IsNot Nothing) Then
            itemInfo.Id = previousItem.Id
            DBContext.UpdateItem(itemInfo, Nothing)
        Else
            DBContext.AddItem(itemInfo, Nothing)
        End If
    End Sub


    Function GetbyAlias(ByVal configType As String, ByVal configAlias As String) As Objects.LorvavexConfig
        Return DBContext.FindItem(Of Objects.LorvavexConfig)(New Dictionary(Of String, String) From {{"ConfigType", configType}, {"ConfigAlias", configAlias}}, Nothing, Nothing, CacheManagement.CacheType.NoCache)
    End Function

    Public Function GetNextId(ByVal itemType As String) As Integer

        Dim configFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ConfigType", IListFilter.CompareType.Equal, itemType, True))

        ' Takes the first row of the type's list sorted on ConfigId with the False flag and adds
        ' one; with no rows of the type, the first id is 1.
        Dim lastItemInfo = DBContext.ListItems(Of Objects.LorvavexConfig)(Sort.CreateSortList("ConfigId", False), configFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.NoCache).FirstOrDefault()

        If lastItemInfo Is Nothing Then
            Return 1
        End If

        Return lastItemInfo.ConfigId + 1

    End Function

    ''' <summary>
    ''' This order carries through PopUpConfig.List and decides which default GetDefaultItem finds
    ''' when more than one item has IsDefault set.
    ''' </summary>
    Function List(ByVal itemType As String) As IEnumerable(Of Objects.LorvavexConfig)
        Dim configFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ConfigType", IListFilter.CompareType.Equal, itemType, True))

        Return DBContext.ListItems(Of Objects.LorvavexConfig)(Sort.CreateSortList("ConfigAlias", False), configFilter, Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.NoCache)
    End Function

End Module
