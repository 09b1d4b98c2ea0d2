' Looks up translated text from two sources: database rows whose NameKey begins with the glossary
' prefix, and resources embedded in an assembly under a type's full name. GlossaryMngr loads each
' language's rows once into a shared dictionary, keyed by the name with the prefix stripped.
' GlossaryFactory.GetText checks the cache first, then that dictionary, then the resources, and
' caches what it finds. Glossary reads only its own resources. List and Find in both classes copy
' the invariant-culture resources into a KEYNAME/KEYVALUE table sorted by key, and Find keeps only
' values that contain the search text.
Imports System.Globalization
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Objects

Public Module GlossaryMngr

    ''' <summary>
    ''' Removed from every matching NameKey to form the term key, and used with a trailing % as the
    ''' LIKE pattern that selects glossary rows.
    ''' </summary>
    Private Const GlossaryPrefix As String = "GLOSSARY."

    ''' <summary>
    ''' Maps a language string to its term dictionary. This module only adds entries and never
    ''' removes them, so a language's rows are read from the database once per process.
    ''' </summary>
    Private LanguageDictionaries As New System.Collections.Generic.Dictionary(Of String, Generic.Dictionary(Of String, String))

    ''' <summary>
    ''' Returns Nothing when the key is absent, and GlossaryFactory.GetText takes that as the signal
    ''' to fall back to resources. Key matching is case-sensitive because GetTerms uses the default
    ''' comparer.
    ''' </summary>
    Public Function GetDBText(language As String, key As String) As String

        Dim terms As Generic.Dictionary(Of String, String)

        SyncLock (LanguageDictionaries)

            ' Checked under the lock so that two threads missing the same language load it once
            ' and Add never meets a duplicate key.
            If Not LanguageDictionaries.ContainsKey(language) Then

                LanguageDictionaries.Add(language, GetTerms(language))

            End If

            terms = LanguageDictionaries(language)

        End SyncLock

        ' The term dictionary is read outside the lock; nothing in this module writes to it after
        ' it has been stored.
        If terms.ContainsKey(key) Then

            Return terms(key)

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a new term map from the database rows, e.g. NameKey "GLOSSARY.Save" becomes key
    ''' "Save". Replace removes every occurrence of the prefix, not only a leading one. An empty or
    ''' Nothing result gives an empty dictionary, and GetDBText caches that too.
    ''' </summary>
    Public Function GetTerms(language As String) As Generic.Dictionary(Of String, String)

        Dim items As New Generic.Dictionary(Of String, String)

        Dim dbItems As IEnumerable(Of MenuTranslation) = List(language)

        If dbItems IsNot Nothing AndAlso dbItems.Count > 0 Then

            For Each Item As MenuTranslation In dbItems

                Dim termKey As String = Item.NameKey.Replace($"{GlossaryPrefix}", String.Empty)

                ' When two rows reduce to the same key, the first one returned wins.
                If Not items.ContainsKey(termKey) Then

                    items.Add(termKey, Item.Message)

                End If

            Next

        End If

        Return items

    End Function

    ''' <summary>
    ''' Combines NameKey LIKE "GLOSSARY.%" with Language LIKE the given value. A language string
    ''' without wildcards therefore acts as an equality test.
    ''' </summary>
    Public Function List(language As String) As IEnumerable(Of MenuTranslation)

        Dim listFilter = Filter.CreateFilter(Expressions.CreateFilter("NameKey", DMPAttributes.Interfaces.IListFilter.CompareType.[Like], $"{GlossaryPrefix}%", True))

        listFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Language", DMPAttributes.Interfaces.IListFilter.CompareType.[Like], language, True)))

        Return DBContext.ListItems(Of MenuTranslation)(Nothing, listFilter, Nothing, 0, 0, Nothing, True, CacheType.ListCache)

    End Function

End Module

''' <summary>
''' Reads the resources embedded under this class's full name in its own assembly.
''' </summary>
Public Class Glossary

    ''' <summary>
    ''' Gets the invariant resource set without trying parent cultures. Returns Nothing when that
    ''' set is absent; otherwise every entry becomes a row.
    ''' </summary>
    Public Shared Function List() As System.Data.DataView

        ' Set up Resource reader
        Dim readerMgr As Resources.ResourceManager
        Dim resourceSet As Resources.ResourceSet
        Dim AllElements As IDictionaryEnumerator ' Now we need to transfer the data into a datatable

        ' acquire the resource manager and set
        readerMgr = New Resources.ResourceManager(GetType(Glossary).FullName, GetType(Glossary).Assembly)
        resourceSet = readerMgr.GetResourceSet(CultureInfo.InvariantCulture, True, False)

        If (resourceSet Is Nothing) Then Return Nothing

        AllElements = resourceSet.GetEnumerator()
        Dim oTable As New DataTable
        Dim oRow As DataRow
        oTable.Columns.Add(New DataColumn("KEYNAME", GetType(String)))
        oTable.Columns.Add(New DataColumn("KEYVALUE", GetType(String)))
        Do While AllElements.MoveNext
            oRow = oTable.NewRow
            oRow("KEYNAME") = CStr(AllElements.Key)
            oRow("KEYVALUE") = CStr(AllElements.Value)
            oTable.Rows.Add(oRow)
        Loop

        ' now sort the results by KEYNAME
        Dim oNewTable As New DataTable

        ' Clone copies only the schema. Importing the rows in the order Select returns them makes
        ' the new table's physical order sorted by key, so the view shows them sorted without a
        ' Sort expression.
        oNewTable = oTable.Clone

        For Each oRow In oTable.Select("", "KEYNAME ASC")
            oNewTable.ImportRow(oRow)
        Next

        Return New System.Data.DataView(oNewTable)

    End Function

    ''' <summary>
    ''' Same load as List, but it returns the table itself. Only rows whose value contains Text are
    ''' kept, e.g. "save" becomes the filter KEYVALUE LIKE '%save%'. DataTable comparisons ignore
    ''' case by default.
    ''' </summary>
    Public Shared Function Find(Text As String) As System.Data.DataTable

        ' Set up Resource reader
        Dim readerMgr As Resources.ResourceManager
        Dim resourceSet As Resources.ResourceSet
        Dim AllElements As IDictionaryEnumerator ' Now we need to transfer the data into a datatable

        ' acquire the resource manager and set
        readerMgr = New Resources.ResourceManager(GetType(Glossary).FullName, GetType(Glossary).Assembly)
        resourceSet = readerMgr.GetResourceSet(CultureInfo.InvariantCulture, True, False)

        If (resourceSet Is Nothing) Then Return Nothing

        AllElements = resourceSet.GetEnumerator()
        Dim oTable As New DataTable
        Dim oRow As DataRow
        oTable.Columns.Add(New DataColumn("KEYNAME", GetType(String)))
        oTable.Columns.Add(New DataColumn("KEYVALUE", GetType(String)))
        Do While AllElements.MoveNext
            oRow = oTable.NewRow
            oRow("KEYNAME") = CStr(AllElements.Key)
            oRow("KEYVALUE") = CStr(AllElements.Value)
            oTable.Rows.Add(oRow)
        Loop

        ' now sort the results by KEYNAME
        Dim oNewTable As New DataTable


        oNewTable = oTable.Clone
        ' The text sits inside a quoted filter expression, so it is escaped first, e.g. "50%"
        ' becomes "50[%]" and O'Neil becomes O''Neil.
        For Each oRow In oTable.Select("KEYVALUE LIKE '%" & EscapeLikeValue(Text) & "%'", "KEYNAME ASC")
            oNewTable.ImportRow(oRow)
        Next

        Return oNewTable

    End Function

    ' Escapes a value for use inside a quoted LIKE pattern of a DataTable filter expression
    Friend Shared Function EscapeLikeValue(value As String) As String
        ' With Nothing the pattern becomes '%%', so Find returns every row.
        If value Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            Select Case ch
                ' Brackets make the filter parser treat these characters literally; both * and %
                ' are wildcards in DataTable LIKE.
                Case "["c, "]"c, "*"c, "%"c
                    sb.Append("[").Append(ch).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A blank key gives an empty string. The culture defaults to the thread's UI culture name, and
    ''' the cache key looks like "fr-FR_MAINGLOSSARY_Save". Any exception, such as an invalid
    ''' culture name, also gives an empty string.
    ''' </summary>
    Public Shared Function GetText(textKey As String, Optional Culture As String = Nothing) As String
        Try

            If String.IsNullOrWhiteSpace(textKey) Then
                Return String.Empty
            End If

            If String.IsNullOrWhiteSpace(Culture) Then
                Culture = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
            End If

            Dim cacheKey As String = Culture & "_MAINGLOSSARY_" & textKey


            Dim objResText As String = CStr(CacheManagement.GetFromCache(cacheKey))

            ' An empty cached value counts as a miss, so keys that resolve to empty text are
            ' looked up again on each call.
            If Not String.IsNullOrEmpty(objResText) Then
                Return objResText
            End If

            ' GetString without a culture argument reads CurrentUICulture, so the thread is
            ' switched when its name does not start with Culture. For example, "fr-FR" is left
            ' alone for Culture "fr", but "en-US" becomes "fr-FR" for Culture "fr-FR". The change
            ' stays on the thread after this returns.
            If (System.Threading.Thread.CurrentThread.CurrentUICulture.Name.StartsWith(Culture) = False) Then
                System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(Culture)
            End If


            Dim readerMgr As Resources.ResourceManager = New Resources.ResourceManager(GetType(Glossary).FullName, GetType(Glossary).Assembly)

            If readerMgr Is Nothing Then
                Return String.Empty
            End If

            ' use ignorecase for resourcereader
            readerMgr.IgnoreCase = True

            ' The key is lowercased and IgnoreCase is on, so any casing of the key finds the
            ' resource.
            objResText = readerMgr.GetString(textKey.ToLower)

            CacheManagement.SaveToCache(cacheKey, objResText)

            Return objResText


        Catch ex As Exception

            Return String.Empty

        End Try
    End Function


End Class

''' <summary>
''' Base for classes whose resources are embedded under the derived type's full name in the derived
''' type's assembly. MyAssembly and BaseName use the runtime type, not this class.
''' </summary>
Public MustInherit Class GlossaryFactory

    Public ReadOnly Property MyAssembly As System.Reflection.Assembly
        Get
            Return Me.GetType.Assembly
        End Get
    End Property

    Public ReadOnly Property BaseName As String
        Get
            Return Me.GetType.FullName
        End Get
    End Property

    ''' <summary>
    ''' Unlike Glossary.List, a missing resource set leaves the enumerator Nothing, so the loop
    ''' never runs and an empty view is returned instead of Nothing.
    ''' </summary>
    Public Function List() As System.Data.DataView

        ' Set up Resource reader
        Dim readerMgr As New Resources.ResourceManager(BaseName, MyAssembly)
        Dim resourceSet As Resources.ResourceSet
        Dim AllElements As IDictionaryEnumerator ' Now we need to transfer the data into a datatable

        ' acquire the resource set        
        resourceSet = readerMgr.GetResourceSet(CultureInfo.InvariantCulture, True, False)


        If resourceSet IsNot Nothing Then AllElements = resourceSet.GetEnumerator()
        Dim oTable As New DataTable
        Dim oRow As DataRow
        oTable.Columns.Add(New DataColumn("KEYNAME", GetType(String)))
        oTable.Columns.Add(New DataColumn("KEYVALUE", GetType(String)))
        Do While AllElements IsNot Nothing AndAlso AllElements.MoveNext
            oRow = oTable.NewRow
            oRow("KEYNAME") = CStr(AllElements.Key)
            oRow("KEYVALUE") = CStr(AllElements.Value)
            oTable.Rows.Add(oRow)
        Loop

        ' now sort the results by KEYNAME
        Dim oNewTable As New DataTable


        oNewTable = oTable.Clone
        For Each oRow In oTable.Select("", "KEYNAME ASC")
            oNewTable.ImportRow(oRow)
        Next

        Return New System.Data.DataView(oNewTable)

    End Function

    ''' <summary>
    ''' As in List, a missing resource set yields an empty table rather than Nothing.
    ''' </summary>
    Public Function Find(Text As String) As System.Data.DataTable

        ' Set up Resource reader
        Dim readerMgr As New Resources.ResourceManager(BaseName, MyAssembly)
        Dim resourceSet As Resources.ResourceSet
        Dim AllElements As IDictionaryEnumerator ' Now we need to transfer the data into a datatable

        ' acquire the resource set        
        resourceSet = readerMgr.GetResourceSet(CultureInfo.InvariantCulture, True, False)

        If resourceSet IsNot Nothing Then AllElements = resourceSet.GetEnumerator()
        Dim oTable As New DataTable
        Dim oRow As DataRow
        oTable.Columns.Add(New DataColumn("KEYNAME", GetType(String)))
        oTable.Columns.Add(New DataColumn("KEYVALUE", GetType(String)))
        Do While AllElements IsNot Nothing AndAlso AllElements.MoveNext
            oRow = oTable.NewRow
            oRow("KEYNAME") = CStr(AllElements.Key)
            oRow("KEYVALUE") = CStr(AllElements.Value)
            oTable.Rows.Add(oRow)
        Loop

        ' now sort the results by KEYNAME
        Dim oNewTable As New DataTable


        oNewTable = oTable.Clone
        For Each oRow In oTable.Select("KEYVALUE LIKE '%" & Glossary.EscapeLikeValue(Text) & "%'", "KEYNAME ASC")
            oNewTable.ImportRow(oRow)
        Next

        Return oNewTable

    End Function
    ''' <summary>
    ''' The order of lookup is cache, then the database glossary, then resources. Only resources
    ''' need the thread's UI culture switched.
    ''' </summary>
    Public Function GetText(textKey As String, Optional Culture As String = Nothing) As String


        Try

            If String.IsNullOrWhiteSpace(textKey) Then
                Return String.Empty
            End If

            If String.IsNullOrWhiteSpace(Culture) Then
                Culture = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
            End If

            ' The cache key is the culture, the assembly's simple name with dots turned into
            ' underscores, and the key, e.g. "de-DE_A_B_Save" for assembly "A.B, Version=...".
            Dim cacheKey As String = Culture & "_" & MyAssembly.FullName.Substring(0, MyAssembly.FullName.IndexOf(",")).Replace(".", "_") & "_" & textKey


            Dim objResText As String = CStr(CacheManagement.GetFromCache(cacheKey))

            If Not String.IsNullOrEmpty(objResText) Then
                Return objResText
            End If

            ' Passes the culture string exactly as the database language value. The lookup here is
            ' case-sensitive, unlike the resource lookup below.
            objResText = DrataVia.Globalization.GlossaryMngr.GetDBText(Culture, textKey)


            ' Only Nothing falls through to resources; an empty database message is returned and
            ' saved as is.
            If (objResText Is Nothing) Then

                If (System.Threading.Thread.CurrentThread.CurrentUICulture.Name.StartsWith(Culture) = False) Then
                    System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(Culture)
                End If


                Dim readerMgr As New Resources.ResourceManager(BaseName, MyAssembly) With {
                    .IgnoreCase = True
                }

                objResText = readerMgr.GetString(textKey.ToLower)

            End If


            CacheManagement.SaveToCache(cacheKey, objResText)

            Return objResText


        Catch ex As Exception

            Return String.Empty

        End Try
    End Function

    ''' <summary>
    ''' First tries the key with the value appended, e.g. "Status" and "Open" looks up "StatusOpen".
    ''' If that is blank, the base text is formatted with the value as {0}, e.g. "Status: {0}"
    ''' becomes "Status: Open". A Nothing replaceValue makes the first lookup the base key, whose
    ''' text is then returned unformatted.
    ''' </summary>
    Public Function GetTextAndReplace(textKey As String, replaceValue As String,
                                      Optional Culture As String = Nothing) As String


        Dim current As String = GetText(textKey & replaceValue, Culture)

        If Not String.IsNullOrWhiteSpace(current) Then
            Return current
        End If

        current = GetText(textKey, Culture)

        If String.IsNullOrWhiteSpace(current) Then
            Return String.Empty
        End If

        Return String.Format(current, replaceValue)


    End Function

End Class
