' Reads and deletes the report linked to a content item, and lists that report's fields and
' filters. The report is found by its "ContentId" column. Fields and filters are both selected by
' an equality filter on "ReportId". Every call here uses the Identity cache type.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports Lorvavex.Forms.Compatibility
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace Compatibility

    Public Class ReportManager


        Public Shared Function GetInfo(contentId As Integer) As Reports
            Return DBContext.FindItem(Of Reports)("ContentId", contentId.ToString(), Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Identity)
        End Function

        Public Shared Sub Del(contentId As Integer)
            ' Del runs GetInfo first, so the report removed is the one found by ContentId, not by
            ' the report's own id.
            DBContext.DeleteItem(GetInfo(contentId), Nothing, False)
        End Sub

        Public Shared Function ListFields(reportId As Integer) As IEnumerable(Of ReportFields)
            ' No sort list is given here, so this code imposes no order on the fields.
            Return DBContext.ListItems(Of ReportFields)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("ReportId", IListFilter.CompareType.Equal, reportId, True)), Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Identity)
        End Function

        Public Shared Function ListFilters(reportId As Integer) As IEnumerable(Of ReportFilters)
            Return DBContext.ListItems(Of ReportFilters)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("ReportId", IListFilter.CompareType.Equal, reportId, True)), Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Identity)
        End Function

    End Class

End Namespace
