' Manages glossary entries and header/footer records through the DrataVia data mapper, and turns
' glossary terms found in HTML into links. GlossaryTerm builds one case-insensitive regex from
' every stored term and keeps it in a shared field. Save and Delete clear that field, so the next
' Encode rebuilds it from List. Encode masks ampersands and semicolons in both the pattern and the
' HTML, replaces matches with anchors, unmasks, then rewrites the term query values into
' URL-encoded form. HeaderFooter pairs each record with a system portal page: Create makes the
' page before inserting the record and removes it if the insert fails, and Delete removes both.
' The data-access methods, apart from GetbyAlias, catch exceptions, log them through Monitoring
' and return Nothing, False or 0.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFContent", "NETGLO_GLOSSARY")> _
Public Class GlossaryTerm

#Region "Constants"

    ''' <summary>
    ''' Slot {0} takes the modules path from settings. Each $&amp; is the .NET substitution for the
    ''' whole match, so the href query, the title and the link text all carry the matched text as
    ''' written in the HTML, still masked until Encode unmasks it.
    ''' </summary>
    Private Const ReplacePattern As String = "<a href=""{0}GlossaryTerms/ShowTerm.aspx?term=$&"" title=""Termo: $&"" target=""_blank"" class=""glossary-term"">$&</a>"

#End Region

    ''' <summary>
    ''' Cached alternation of all glossary terms, shared by every caller in the process. Nothing
    ''' means it must be rebuilt on the next read.
    ''' </summary>
    Private Shared _encodePattern As String
    Private Shared Property EncodePattern() As String
        Get
            ' Built lazily. If List returns Nothing or no terms, the field stays empty and every
            ' later read queries again.
            If String.IsNullOrEmpty(_encodePattern) Then
                Dim terms As GlossaryTerm() = GlossaryTerm.List()

                If terms IsNot Nothing AndAlso terms.Length > 0 Then
                    Dim sb As New Text.StringBuilder

                    ' The lookbehind rejects a term that comes right after an opening a or script
                    ' tag, so text already linked is not linked again.
                    sb.Append("(?<!\<(a|script)[^>]*>)((")

                    Dim encodedTerm As String
                    For i As Integer = 0 To terms.Length - 1
                        ' Trims the name in memory only; nothing is saved here.
                        terms(i).Name = terms(i).Name.Trim()

                        If i > 0 Then
                            sb.Append("|")
                        End If

                        ' Alternatives are tried in List order and the first that matches at a
                        ' position wins. With terms "net" then "net zero", the text "net zero"
                        ' links only "net", because \b matches before the space.
                        sb.AppendFormat("\b{0}\b", Text.RegularExpressions.Regex.Escape(terms(i).Name))

                        ' A name that changes under HTML encoding is added a second time in
                        ' encoded form, so content that stores it as entities still matches.
                        encodedTerm = DrataVia.Library.Text.HTMLEncode(terms(i).Name)
                        If encodedTerm <> terms(i).Name Then
                            sb.Append("|")
                            sb.AppendFormat("\b{0}\b", Text.RegularExpressions.Regex.Escape(encodedTerm))
                        End If
                    Next

                    ' (?!([^<]+)?>) rejects a match that is followed by a > before any <, which is
                    ' text inside a tag. The last lookahead rejects a match followed by a closing
                    ' </a> or </script> tag after a run of characters outside the bracketed class.
                    sb.Append(")(?!([^<]+)?>))(?![^((a|script)>)]*?\</(a|script)>)")

                    _encodePattern = sb.ToString()
                End If
            End If

            Return _encodePattern
        End Get
        Set(ByVal Value As String)
            _encodePattern = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps each &amp; and ; in word characters so the \b boundaries around an encoded term can
    ''' match. For example, "&amp;amp;" becomes "a&amp;ºaampzº;z". Encode applies this to the
    ''' pattern and the HTML alike, and Nothing passes through as Nothing.
    ''' </summary>
    Private Shared Function EncodeSpecialBoundaryCases(ByVal input As String) As String
        Dim output As String = Nothing
        If input IsNot Nothing Then
            output = input.Replace("&", "a&ºa").Replace(";", "zº;z")
        End If
        Return output
    End Function

    ''' <summary>
    ''' Inverse of the masking above. It also turns any marker sequences already present in the
    ''' input into &amp; or ;.
    ''' </summary>
    Private Shared Function DecodeSpecialBoundaryCases(ByVal input As String) As String
        Dim output As String = Nothing
        If input IsNot Nothing Then
            output = input.Replace("a&ºa", "&").Replace("zº;z", ";")
        End If
        Return output
    End Function
    ''' <summary>
    ''' The regex step is skipped for null or empty HTML or an empty pattern. The URL rewrite uses
    ''' Server.UrlEncode on HttpContext.Current, so it needs a web request whenever terms exist.
    ''' </summary>
    Public Shared Function Encode(ByVal sourceHtml As String) As String
        Dim processedHTML As String = Nothing

        Dim pattern As String = EncodeSpecialBoundaryCases(GlossaryTerm.EncodePattern)
        sourceHtml = EncodeSpecialBoundaryCases(sourceHtml)
        If Not String.IsNullOrEmpty(sourceHtml) AndAlso Not String.IsNullOrEmpty(pattern) Then
            Dim replacement As String = String.Format(GlossaryTerm.ReplacePattern, Settings.AppSettings.Paths.Modules)
            ' IgnoreCase lets "Glossary" in content match a term stored as "glossary", while $&
            ' keeps the content's casing.
            processedHTML = System.Text.RegularExpressions.Regex.Replace(sourceHtml, pattern, replacement, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Else
            processedHTML = sourceHtml
        End If

        ' Unmasking must happen before the rewrite below, which searches for the plain
        ' HTML-encoded term text.
        processedHTML = DecodeSpecialBoundaryCases(processedHTML)

        Dim terms As GlossaryTerm() = GlossaryTerm.List()

        If processedHTML IsNot Nothing AndAlso terms IsNot Nothing AndAlso terms.Length > 0 Then
            Dim termURLEncoded As String
            For i As Integer = 0 To terms.Length - 1
                ' Only names whose URL-encoded form differs, ignoring case, are rewritten. For
                ' these, the href holds the matched HTML-encoded text, which is replaced with the
                ' URL-encoded stored name.
                If Not Web.HttpContext.Current.Server.UrlEncode(terms(i).Name).Equals(terms(i).Name, StringComparison.OrdinalIgnoreCase) Then
                    termURLEncoded = String.Format("term={0}""", DrataVia.Library.Text.HTMLEncode(terms(i).Name))
                    processedHTML = processedHTML.Replace(termURLEncoded, String.Format("term={0}""", Web.HttpContext.Current.Server.UrlEncode(terms(i).Name)))
                End If
            Next

            ' A second, case-insensitive pass catches hrefs whose matched text differs in case
            ' from the stored name. The first pass only handles exact matches through an ordinal
            ' Replace.
            For i As Integer = 0 To terms.Length - 1
                If Not Web.HttpContext.Current.Server.UrlEncode(terms(i).Name).Equals(terms(i).Name, StringComparison.OrdinalIgnoreCase) Then
                    termURLEncoded = String.Format("term={0}""", DrataVia.Library.Text.HTMLEncode(terms(i).Name))
                    processedHTML = System.Text.RegularExpressions.Regex.Replace(processedHTML, System.Text.RegularExpressions.Regex.Escape(termURLEncoded), String.Format("term={0}""", Web.HttpContext.Current.Server.UrlEncode(terms(i).Name)), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
            Next
        End If

        Return processedHTML
    End Function

    Public Shared Function GetInfo(ByVal id As Integer) As GlossaryTerm
        Try
            ' Loads by primary key through the collection cache. Any exception is logged and
            ' yields Nothing.
            Return DrataVia.DataMapper.DBContext.GetItem(Of GlossaryTerm)(id, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Collection)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.GetInfo(id)", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetInfo(ByVal name As String) As GlossaryTerm
        Try
            Dim result As GlossaryTerm = Nothing

            ' The filter's final argument is True here and False in GetInfoCS. When several rows
            ' return, the first whose Name equals name under VB string comparison wins; otherwise
            ' the first row is returned.
            Dim dbResult As IEnumerable(Of GlossaryTerm) = DrataVia.DataMapper.DBContext.ListItems(Of GlossaryTerm)(Nothing, DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Name", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, name, True)), Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Collection)

            If dbResult IsNot Nothing AndAlso dbResult.Count > 0 Then
                If dbResult.Count = 1 Then
                    result = dbResult.ElementAtOrDefault(0)
                Else
                    ' CShort overflows past 32768 rows, and the Catch then returns Nothing.
                    For I As Short = 0 To CShort(dbResult.Count - 1)
                        If dbResult.ElementAtOrDefault(I).Name = name Then
                            result = dbResult.ElementAtOrDefault(I)
                            Exit For
                        End If
                    Next
                    If result Is Nothing Then result = dbResult.ElementAtOrDefault(0)
                End If
            End If

            Return result
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.GetInfo(name)", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetInfoCS(ByVal name As String) As GlossaryTerm
        Try
            Dim result As GlossaryTerm = Nothing

            ' Same query with the flag False, returning the first row. ValidateGlossaryItem relies
            ' on it for the name-uniqueness check.
            Dim dbResult As IEnumerable(Of GlossaryTerm) = DrataVia.DataMapper.DBContext.ListItems(Of GlossaryTerm)(Nothing, DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Name", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, name, False)), Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Collection)

            If dbResult IsNot Nothing AndAlso dbResult.Count > 0 Then
                result = dbResult.ElementAtOrDefault(0)
            End If

            Return result
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.GetInfoCS(name)", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function List() As GlossaryTerm()
        Try
            ' Copies the cached result into a new array. An empty table gives an empty array, but
            ' a failure gives Nothing, so callers check both.
            Dim listResult As IEnumerable(Of GlossaryTerm) = DrataVia.DataMapper.DBContext.ListAllItems(Of GlossaryTerm)(Nothing, False, Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Collection)
            Dim resultList As New List(Of GlossaryTerm)

            If listResult IsNot Nothing AndAlso listResult.Count > 0 Then
                For Each item As GlossaryTerm In listResult
                    resultList.Add(item)
                Next
            End If
            Return resultList.ToArray()
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.List()", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return Nothing
        End Try
    End Function

    Public Overridable Function Save() As Boolean
        Try
            ' Id 0 marks an unsaved term and routes to AddItem; any other Id updates. An invalid
            ' item returns False and leaves the cached pattern alone.
            If ValidateGlossaryItem(Me) Then
                If Me.Id = 0 Then
                    DrataVia.DataMapper.DBContext.AddItem(Of GlossaryTerm)(Me)
                Else
                    DrataVia.DataMapper.DBContext.UpdateItem(Of GlossaryTerm)(Me)
                End If
            Else
                Return False
            End If
            ' Clearing the cache after a successful write makes the next Encode rebuild the
            ' pattern with the changed name.
            GlossaryTerm.EncodePattern = Nothing
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.Save()", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns an Object holding a Boolean. It requires
    ''' non-empty Name and Description and no other record with that name. A new term (Id 0) whose
    ''' name belongs to Id 5 fails because 5 &lt;&gt; 0, while re-saving Id 5 passes.
    ''' </summary>
    Private Shared Function ValidateGlossaryItem(ByVal item As GlossaryTerm)
        Dim Valid As Boolean = False
        If item IsNot Nothing Then
            Valid = (Not String.IsNullOrEmpty(item.Name) AndAlso Not String.IsNullOrEmpty(item.Description))
            If Valid Then
                Dim CheckItem As GlossaryTerm = GetInfoCS(item.Name)
                Valid = (CheckItem Is Nothing OrElse CheckItem.Id = item.Id)
            End If
        End If
        Return Valid
    End Function

    Public Overridable Function Delete() As Boolean
        Try
            DrataVia.DataMapper.DBContext.DeleteItem(Of GlossaryTerm)(Me)
            ' Clears the cached pattern so the removed term stops being linked.
            GlossaryTerm.EncodePattern = Nothing
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.Delete()", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return False
        End Try
    End Function

    Public Shared Function Delete(ByVal id As Object) As Boolean
        Try
            ' A missing id returns True, treating an absent term as already deleted. Otherwise the
            ' instance Delete decides the result.
            Dim item As GlossaryTerm = GlossaryTerm.GetInfo(id)
            If item IsNot Nothing Then
                Return item.Delete()
            End If
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "GlossaryTerm.Delete(id)", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return False
        End Try
    End Function

#Region "Properties"

    <DMPIdProperty("GLO_N_ID")> _
    Public Overridable Property Id() As Integer

    <DMPProperty("GLO_C_NAME")> _
    Public Overridable Property Name() As String

    <DMPProperty("GLO_C_DESCRIPTION")> _
    Public Overridable Property Description() As String

#End Region

End Class

Public Class HeaderFooter

    Public Shared Function GetInfo(ByVal Id As Integer) As DrataVia.ValdaRex.ValueObjects.HeaderFooter
        Try
            Return DrataVia.DataMapper.DBContext.GetItem(Of ValdaRex.ValueObjects.HeaderFooter)(Id, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Collection)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "Management.HeaderFooter.GetInfo", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return Nothing
        End Try

    End Function

    Public Shared Function GetbyAlias(ByVal ItemAlias As String) As DrataVia.ValdaRex.ValueObjects.HeaderFooter
        ' Has no Try, so mapper exceptions reach the caller; Create and Update call it inside
        ' their own Try. When several rows share the alias, the first is returned.
        Dim ResultItems As IEnumerable(Of DrataVia.ValdaRex.ValueObjects.HeaderFooter) = DrataVia.DataMapper.DBContext.ListItems(Of ValdaRex.ValueObjects.HeaderFooter)(Nothing, DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Alias", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, ItemAlias, True)), Nothing, 0, 0, Nothing, True, DrataVia.Library.CacheManagement.CacheType.Collection)
        If ResultItems Is Nothing OrElse ResultItems.Count = 0 Then
            Return Nothing
        Else
            Return ResultItems(0)
        End If
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            ' Unlike the glossary Delete, an unknown Id returns False. The linked page is deleted
            ' before the record.
            Dim HeaderInfo As DrataVia.ValdaRex.ValueObjects.HeaderFooter = DrataVia.DataMapper.DBContext.GetItem(Of ValdaRex.ValueObjects.HeaderFooter)(Id, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Collection)

            If (HeaderInfo Is Nothing) Then Return False

            PortalPage.Delete(HeaderInfo.PageId)
            DrataVia.DataMapper.DBContext.DeleteItem(Of ValdaRex.ValueObjects.HeaderFooter)(HeaderInfo)

            Monitoring.Events.Raise(Monitoring.EventTypes.Info, "Management.HeaderFooter.Delete", "Alias : " & HeaderInfo.Alias & " Id : " & HeaderInfo.Id, Monitoring.EventCodes.ValdaRex_Management)
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "Management.HeaderFooter.Delete", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the new Id, or 0 on any failure, because Nothing converts to 0 for Integer.
    ''' DuplicateItem is only ever set to True on an alias clash, so callers pass False in to tell a
    ''' clash from other failures.
    ''' </summary>
    Public Shared Function Create(ByRef HeaderInfo As DrataVia.ValdaRex.ValueObjects.HeaderFooter, Optional ByRef DuplicateItem As Boolean = False) As Integer
        Try
            If GetbyAlias(HeaderInfo.Alias) IsNot Nothing Then
                DuplicateItem = True
                Return Nothing
            End If

            ' A portal that comes back as Nothing or with Id 0 ends in the outer Catch and a
            ' return of 0.
            Dim Portal As ValdaRex.ValueObjects.Portal = Management.Portal.GetInfo(HeaderInfo.Owner)
            If Portal.Id = 0 Then
                Throw New Exception("Error on saving header info [WrongPortalId]")
            End If
            Dim NewPage As New ValdaRex.ValueObjects.PortalPage
            Dim PortalRootArea As ValdaRex.ValueObjects.Area = Management.Area.GetInfo(Portal.RootAreaId)

            With NewPage
                ' Page alias and title derive from the header alias: "main" gives "WFHF_main" and
                ' "HEADER/FOOTER [main]". Update never changes them.
                .Alias = "WFHF_" & HeaderInfo.Alias
                .Area = PortalRootArea
                .Creation = Now
                .Creator = Settings.CurrentUser.ToString
                .Editors = HeaderInfo.Editors
                .Keywords = ""
                .LastPublisher = ""
                .LocalOnly = False
                .MetaTags = ""
                .Published = False
                .Readers = ""
                .Status = ValdaRex.ValueObjects.Constants.PageStatus.Restored
                .SystemPage = True
                .Title = "HEADER/FOOTER [" & HeaderInfo.Alias & "]"
            End With

            ' The page must exist first, because its Id is stored on the record.
            HeaderInfo.PageId = PortalPage.Create(NewPage, False)
            ' If the insert throws or leaves Id at 0, the page just created is deleted and the
            ' exception rethrown to the outer Catch, so the page is not left without a record.
            Try
                DrataVia.DataMapper.DBContext.AddItem(Of ValdaRex.ValueObjects.HeaderFooter)(HeaderInfo)

                If HeaderInfo.Id = 0 Then Throw New Exception("Error on saving header info")
            Catch
                If HeaderInfo.PageId <> 0 Then PortalPage.Delete(HeaderInfo.PageId)
                Throw
            End Try
            Monitoring.Events.Raise(Monitoring.EventTypes.Info, "Management.HeaderFooter.Add", "Alias : " & HeaderInfo.Alias & " Id : " & HeaderInfo.Id, Monitoring.EventCodes.ValdaRex_Management)
            Return HeaderInfo.Id
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "Management.HeaderFooter.Add", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return Nothing
        End Try
    End Function
    Public Shared Function Update(ByRef HeaderInfo As DrataVia.ValdaRex.ValueObjects.HeaderFooter, Optional ByRef DuplicateItem As Boolean = False) As Boolean
        Try
            ' Another record with the same alias sets DuplicateItem and returns False. The same
            ' alias on this same Id is allowed.
            Dim ExistingHeader As DrataVia.ValdaRex.ValueObjects.HeaderFooter = GetbyAlias(HeaderInfo.Alias)
            If ExistingHeader IsNot Nothing AndAlso ExistingHeader.Id <> HeaderInfo.Id Then
                DuplicateItem = True
                Return False
            End If

            ExistingHeader = GetInfo(HeaderInfo.Id)
            If ExistingHeader Is Nothing OrElse ExistingHeader.Id = 0 Then
                ' Nothing converts to False here, so a missing record reads like any other
                ' failure.
                Return Nothing
            End If

            ' Only Alias and Editors are copied onto the stored record, so other fields of
            ' HeaderInfo are not saved.
            ExistingHeader.Alias = HeaderInfo.Alias
            ExistingHeader.Editors = HeaderInfo.Editors

            DrataVia.DataMapper.DBContext.UpdateItem(Of ValdaRex.ValueObjects.HeaderFooter)(ExistingHeader)

            Monitoring.Events.Raise(Monitoring.EventTypes.Info, "Management.HeaderFooter.Update", "Alias : " & HeaderInfo.Alias & " Id : " & HeaderInfo.Id, Monitoring.EventCodes.ValdaRex_Management)
            Return (True)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvt, "Management.HeaderFooter.Update", ex.ToString, Monitoring.EventCodes.ValdaRex_Management, ex)
            Return (False)
        End Try

    End Function

End Class
