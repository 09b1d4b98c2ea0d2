' Stores and looks up translated menu texts through static DBContext wrappers that log exceptions
' and return empty values instead of rethrowing. GetTranslation builds a filter requiring both the
' key and the language to match, runs it through List and takes the first row's Message.
' Tools.GetMenuText calls it with the thread's UI culture name and treats an empty result as a
' miss, falling back to the glossary. Add, Update and Delete clear the cache only after the
' DBContext write returns.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Monitoring

Namespace Management

    ''' <summary>
    ''' Texts of menu entries in other languages (WFMET_MENUTRANSLATION), found by NameKey and
    ''' Language. Writes clear the menu cache. Failures are logged under code 101000.
    ''' </summary>
    Public Class MenuTranslation

        Public Shared Function GetInfo(ByVal Id As Integer) As Objects.MenuTranslation
            Try
                Return DBContext.GetItem(Of Objects.MenuTranslation)(Id)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuTranslation.GetInfo", ex.ToString, EventCodes.Framework, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The message for the key in the language (e.g. "en-US"), or "" when there is none.
        ''' </summary>
        Public Shared Function GetTranslation(ByVal NameKey As String, ByVal Language As String) As String
            ' A blank key or language returns "" before any filter is built, so no query runs.
            If String.IsNullOrWhiteSpace(NameKey) OrElse String.IsNullOrWhiteSpace(Language) Then Return String.Empty
            Try
                Dim keyFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("NameKey", IListFilter.CompareType.Equals, NameKey, True))
                keyFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Language", IListFilter.CompareType.Equals, Language, True)))
                ' No sort fields are given, so when several rows share key and language, which one
                ' FirstOrDefault picks is not fixed here.
                Dim found As Objects.MenuTranslation = List(Nothing, keyFilter, 0, 0).FirstOrDefault()
                If found Is Nothing Then Return String.Empty
                Return found.Message
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuTranslation.GetTranslation", ex.ToString, EventCodes.Framework, ex)
                Return String.Empty
            End Try
        End Function

        Public Shared Function List(Optional ByVal SortFields As List(Of ISortCriteria) = Nothing, Optional ByVal ListFilter As FilterItem = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of Objects.MenuTranslation)
            Try
                Dim result As IEnumerable(Of Objects.MenuTranslation) = DBContext.ListItems(Of Objects.MenuTranslation)(SortFields, ListFilter, Nothing, MaximumRows, StartRowIndex)
                ' A null from ListItems becomes an empty list, which keeps FirstOrDefault in
                ' GetTranslation from being called on Nothing.
                Return If(result, New List(Of Objects.MenuTranslation))
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuTranslation.List", ex.ToString, EventCodes.Framework, ex)
                Return New List(Of Objects.MenuTranslation)
            End Try
        End Function

        Public Shared Function Add(ByVal TranslationInfo As Objects.MenuTranslation) As Integer
            Try
                DBContext.AddItem(TranslationInfo)
                ' Runs only after AddItem returns. Unlike MenuItem.Add, success raises no
                ' information event, and an exception after the insert still gives -1.
                Cache.ClearAllCache()
                Return TranslationInfo.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuTranslation.Add", ex.ToString, EventCodes.Framework, ex)
                Return -1
            End Try
        End Function

        Public Shared Function Update(ByVal TranslationInfo As Objects.MenuTranslation) As Boolean
            Try
                DBContext.UpdateItem(TranslationInfo)
                Cache.ClearAllCache()
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuTranslation.Update", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

        Public Shared Function Delete(ByVal Id As Integer) As Boolean
            Try
                ' The Id is passed as text, so Id 7 becomes "7".
                DBContext.DeleteItem(Of Objects.MenuTranslation)(CStr(Id), Nothing, False)
                Cache.ClearAllCache()
                Return True
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Management.MenuTranslation.Delete", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
