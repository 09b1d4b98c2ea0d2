' Keeps the links between content items and forms as FormContent records holding a ContentId and a
' FormId. GetFormInfo and Delete both find a link by listing records filtered on ContentId and
' taking the first one. GetFormInfo then loads the linked form through Form.GetInfo, which reads
' with smart caching. Create and Update pass a record straight to DBContext with no checks of
' their own.
Option Strict On
Option Explicit On

Imports SELVILOR.Alvitix.Objects
Imports DrataVia
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library.CacheManagement


'***************************************************************
' Summary:	The FormContentManagement object handles the defining of
'           the content item/form relationships
'***************************************************************
Public Class FormContent

#Region "Retrieval"

    ''' <summary>
    ''' Resolves a content id to its form in two reads: first the link record, then the form by its
    ''' FormId. Returns Nothing when no link matches; when several links match, only the first one
    ''' listed is used.
    ''' </summary>
    Public Shared Function GetFormInfo(contentId As Integer) As Objects.Form
        Dim filter As DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(
              DataMapper.Expressions.CreateFilter("ContentId", Interfaces.IListFilter.CompareType.Equals, contentId))

        Dim record As Objects.FormContent = DBContext.ListItems(Of Objects.FormContent)(,
            filter).FirstOrDefault

        If record Is Nothing Then
            Return Nothing
        Else
            Return Form.GetInfo(record.FormId)
        End If

    End Function

    ''' <summary>
    ''' Deletes at most one link, the first match, so any other links for the same content id
    ''' remain. A content id with no link does nothing.
    ''' </summary>
    Public Shared Sub Delete(contentId As Integer)
        Dim filter As DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ContentId", Interfaces.IListFilter.CompareType.Equals, contentId))

        Dim record As Objects.FormContent = DBContext.ListItems(Of Objects.FormContent)(,
            filter).FirstOrDefault

        If record IsNot Nothing Then
            DBContext.DeleteItem(Of Objects.FormContent)(record)
        End If
    End Sub

#End Region

#Region "Maintenance"

    Public Shared Sub Create(itemInfo As Objects.FormContent)
        DBContext.AddItem(Of Objects.FormContent)(itemInfo)
    End Sub

    Public Shared Sub Update(itemInfo As Objects.FormContent)
        DBContext.UpdateItem(Of Objects.FormContent)(itemInfo)
    End Sub

#End Region

#Region "List Retrieval"

    Public Shared Function List(formId As Integer,
                         Optional sortField As String = Nothing,
                         Optional ascending As Boolean = True) As IEnumerable(Of Objects.FormContent)

        ' Returns the links for one form, read with CacheType.Smart. A blank sortField gives no
        ' sort list, so the order is then the store's.
        Return DBContext.ListItems(Of Objects.FormContent)(DataMapper.Sort.CreateSortList(sortField, ascending),
            DataMapper.Filter.CreateFilter(
                DataMapper.Expressions.CreateFilter(
                "FormId",
                Interfaces.IListFilter.CompareType.Equals,
                formId)),
            Nothing, 0, 0, Nothing, True, CacheType.Smart
        )
    End Function

#End Region

End Class
