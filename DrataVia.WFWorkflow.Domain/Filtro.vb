' Thin data-access wrappers over DBContext for filters and their filter items: read by id, delete,
' create, update and, for filters, listing by process. Single reads go through the core cache
' level. Filter lists match ProcessoId exactly and are sorted by Nome, and ListComplete also asks
' for a nested property of the items to be preloaded.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Library.ArrayListHelper
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Objects
Imports DrataVia.Objects.ModuleInfo

Public Module Filtro

    ''' <summary>
    ''' preloadProperties is passed unchanged to DBContext, so Nothing leaves the loading choice to
    ''' GetItem.
    ''' </summary>
    Public Function GetInfo(ByVal ItemId As Integer, Optional preloadProperties As List(Of String) = Nothing) As DrataVia.WFWorkflow.Objects.Filtro

        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Filtro)(ItemId, preloadProperties:=preloadProperties, cache:=CacheType.Core)

    End Function

    Public Sub Delete(ByVal ItemId As Integer)

        ' DeleteItem takes the key as a string, so the integer id is converted first.
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.Filtro)(ItemId.ToString)

    End Sub

    ''' <summary>
    ''' Returns the Id read back from ItemInfo after AddItem, so the caller gets whatever value
    ''' AddItem left on the object.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Filtro) As Integer

        DBContext.AddItem(ItemInfo)
        Return ItemInfo.Id

    End Function

    Public Sub Update(ByVal ItemInfo As DrataVia.WFWorkflow.Objects.Filtro)

        DBContext.UpdateItem(ItemInfo)

    End Sub

    Public Function List(ProcessoId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Filtro)

        ' Builds a single equality rule on ProcessoId, so only filters of that process are
        ' returned.
        Dim whereRule = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equal, ProcessoId))

        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Filtro)(Sort.CreateSortList("Nome"), whereRule)

    End Function

    ''' <summary>
    ''' Same query as List, but it also passes the preload path "Itens(0).PortalId" so the nested
    ''' item property is loaded with each filter.
    ''' </summary>
    Public Function ListComplete(ProcessoId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Filtro)

        Dim whereRule = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equal, ProcessoId))
        Dim preloadProperties As New List(Of String)
        preloadProperties.Add("Itens(0).PortalId")
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Filtro)(Sort.CreateSortList("Nome"), whereRule, preloadProperties:=preloadProperties)

    End Function

End Module

Public Module FiltroItem

    ''' <summary>
    ''' Unlike Filtro.GetInfo, this takes no preload list and reads through the core cache level
    ''' only.
    ''' </summary>
    Public Function GetInfo(ByVal ItemId As Integer) As DrataVia.WFWorkflow.Objects.FiltroItem

        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.FiltroItem)(ItemId, cache:=CacheType.Core)

    End Function

    Public Sub Delete(ByVal ItemId As Integer)

        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.FiltroItem)(ItemId.ToString)

    End Sub

    ''' <summary>
    ''' Like Filtro.Create, this returns the Id found on ItemInfo after AddItem has run.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.FiltroItem) As Integer

        DBContext.AddItem(ItemInfo)
        Return ItemInfo.Id

    End Function

    Public Sub Update(ByVal ItemInfo As DrataVia.WFWorkflow.Objects.FiltroItem)

        DBContext.UpdateItem(ItemInfo)

    End Sub

End Module
