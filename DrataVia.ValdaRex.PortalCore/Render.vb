' Post-processes a rendered page's HTML string by running a chain of placeholder substitutions and
' marker-based removals on it before it is returned to the caller. RenderPage picks the chain from
' the request action: content actions get the full sequence, resource and service requests pass
' through unchanged, and any other action gets only meta tags and design paths. Each step takes
' and returns the whole string, and most return an empty string for empty input. Markers are
' either HTML comments or %%NAME%% tokens, and the removal steps cut from an opening marker to the
' end of its matching closing marker. Partial-page Ajax replies have their length fields
' recomputed last, because the substitutions change segment lengths.
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.Management

Public Class Render
    ''' <summary>
    ''' Entry point for the pipeline; a null or empty output skips every step, including the Ajax
    ''' fix-up, and is returned as given.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Function RenderPage(ByVal output As String) As String

        Events.Raise(EventTypes.Trace, "Render RenderPage", "Start RenderPage", EventCodes.Site_Generator_Error, Nothing)

        If String.IsNullOrEmpty(output) = False Then
            Select Case Settings.Request.Action
                ' The order matters: PrintHide and BrowserHide drop whole blocks before anything
                ' is substituted into them, and GlossaryReplace runs last so it works on the final
                ' text with every placeholder already resolved.
                Case ValueObjects.RequestSettings.RequestAction.Site, ValueObjects.RequestSettings.RequestAction.Page,
                    ValueObjects.RequestSettings.RequestAction.Article, ValueObjects.RequestSettings.RequestAction.Content,
                    ValueObjects.RequestSettings.RequestAction.Document, ValueObjects.RequestSettings.RequestAction.File

                    output = Render.MetaInfo(output)
                    output = Render.PrintHide(output)
                    output = Render.BrowserHide(output)
                    output = Render.ReplaceDesign(output)
                    output = Render.ReplaceEnvironment(output)
                    output = Render.Personalize(output)
                    output = Render.ReplaceConstants(output)
                    output = Library.ContextManagement.ContextManager.ReplaceContextValues(output)
                    output = Render.DateHide(output)
                    output = Render.GlossaryReplace(output)

                ' Resource and service responses are left untouched here; only the Ajax length
                ' fix-up below can still change them.
                Case ValueObjects.RequestSettings.RequestAction.Resource, ValueObjects.RequestSettings.RequestAction.Service

                ' Any action not listed above only gets the meta tags and the path and URL
                ' placeholders.
                Case Else

                    output = Render.MetaInfo(output)
                    output = Render.ReplaceDesign(output)

            End Select

            ' ASP.NET AJAX sends this header on UpdatePanel async postbacks, and the reply body is
            ' then a pipe-delimited length|type|id|content| stream; the substitutions above change
            ' content lengths, so TrataAjax recomputes them. CStr is needed because TrataAjax has
            ' no declared return type and returns Object.
            If Not String.IsNullOrWhiteSpace(Web.HttpContext.Current.Request.Headers("X-MicrosoftAjax")) AndAlso Web.HttpContext.Current.Request.Headers("X-MicrosoftAjax") = "Delta=true" Then
                output = CStr(Render.TrataAjax(output))
            End If
        End If

        Events.Raise(EventTypes.Trace, "Render RenderPage", "End RenderPage", EventCodes.Site_Generator_Error, Nothing)

        Return output
    End Function

    ''' <summary>
    ''' Links glossary terms only when ValdaRex.EnableGlossary is on; otherwise the text is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function GlossaryReplace(ByVal Conteudo As String) As String
        Events.Raise(EventTypes.Trace, "Render GlossaryReplace", "Start GlossaryReplace", EventCodes.Site_Generator_Error, Nothing)
        ' The setting defaults to False when absent, so glossary linking stays off unless it is
        ' configured.
        If Library.Settings.GetSetting(Of Boolean)("ValdaRex.EnableGlossary", False) = False Then

            Return Conteudo

        Else
            Dim tmpS As String
            tmpS = Conteudo
            ' Maps each placeholder token to the original text it hides; the same dictionary is
            ' handed to MatchSaver, so the Ajax lines and the protected tags are all restored in
            ' one final pass.
            Dim ArrNoSubs As New SortedDictionary(Of String, String)
            '***************************************************************************************************
            '** protege script AJAX																															 **
            '***************************************************************************************************
            Events.Raise(EventTypes.Trace, "Render GlossaryReplace", "GlossaryReplace [tratamento AJAX]", EventCodes.Site_Generator_Error, Nothing)
            Dim tmp3s As String
            Dim arrA As New ArrayList
            arrA.AddRange(Conteudo.Split(vbCrLf))
            ' A pipe on the first line is taken as an Ajax delta reply. Its first and last lines
            ' are swapped for fixed tokens so that Encode cannot alter the delta framing. With a
            ' single line, both tokens map to the same text, and the second Replace finds nothing
            ' because that text is already gone.
            If arrA IsNot Nothing AndAlso arrA.Count > 0 AndAlso arrA(0).ToString.IndexOf("|") <> -1 Then
                'tem ajax no conteúdo

                tmp3s = "ZZAJX1"
                ArrNoSubs.Add(tmp3s, arrA(0).ToString)
                tmpS = tmpS.Replace(arrA(0).ToString, tmp3s)
                If arrA.Count > 0 Then
                    tmp3s = "ZZAJX2"
                    ArrNoSubs.Add(tmp3s, arrA.Item(arrA.Count - 1).ToString)
                    tmpS = tmpS.Replace(arrA.Item(arrA.Count - 1).ToString, tmp3s)
                End If
            End If

            '**************************************************************************************************************************************************************************
            '** protege códigos SCRIPT/A/STYLE/SELECT/TEXTAREA																																			**
            '**************************************************************************************************************************************************************************		
            Events.Raise(EventTypes.Trace, "Render GlossaryReplace", "GlossaryReplace [protege tags]", EventCodes.Site_Generator_Error, Nothing)
            Dim tmp2S As String
            Dim ms2 As New MatchSaver(ArrNoSubs)
            ' Protects script, a, style, select, textarea and head elements up to their matching
            ' closing tag (via the \1 backreference), self-closing input tags, SKIPREPLACE comment
            ' blocks and one class of title cell. The lazy .+? stops at the first closing tag, and
            ' Singleline lets it span lines.
            tmp2S = "\<(script|a|style|select|textarea|head).+?(\</\1>)|\<input.+?/>|\<\!--SKIPREPLACE-->.+?\<\!--/SKIPREPLACE-->|\<td class=\""Paginatipo_expand_titulo\"".+?\</td>"
            ' Each protected region becomes a numbered _MSSWF_n_ token. The option flags are added
            ' rather than Or-ed, which gives the same value because they are distinct bits.
            tmpS = Regex.Replace(tmpS, tmp2S, New MatchEvaluator(AddressOf ms2.MatchScriptSave), RegexOptions.Compiled + RegexOptions.IgnoreCase + RegexOptions.Singleline)

            '***************************************************************************************************
            '** Trata conteúdo																															 **
            '***************************************************************************************************
            Events.Raise(EventTypes.Trace, "Render GlossaryReplace", "GlossaryReplace [GlossaryTerm.Encode]", EventCodes.Site_Generator_Error, Nothing)
            ' Encode only sees free text plus opaque tokens, so links cannot be inserted inside
            ' tags, attributes, scripts or existing anchors.
            tmpS = GlossaryTerm.Encode(tmpS)


            '***************************************************************************************************
            '** retorna textos originais																															 **
            '***************************************************************************************************
            Events.Raise(EventTypes.Trace, "Render GlossaryReplace", "GlossaryReplace [retorna textos protegidos]", EventCodes.Site_Generator_Error, Nothing)
            ' Swaps every token back for its saved text. A token matched here must exist in the
            ' dictionary, or the lookup throws.
            tmpS = Regex.Replace(tmpS, "(_MSSWF_[0-9]+_)|(ZZAJX1)|(ZZAJX2)", New MatchEvaluator(AddressOf ms2.MatchScriptReturn), RegexOptions.Compiled + RegexOptions.IgnoreCase + RegexOptions.Singleline)

            Return tmpS
        End If

    End Function

    ''' <summary>
    ''' Holds a running counter and the shared token dictionary used by the two regex callbacks.
    ''' Matches are numbered in the order the regex finds them, so the first protected region
    ''' becomes "_MSSWF_1_". A fresh instance per GlossaryReplace call makes numbering restart at 1.
    ''' </summary>
    Private Class MatchSaver
        Private i As Integer = 0
        Private dic As SortedDictionary(Of String, String)
        Public Sub New(ByVal dic As SortedDictionary(Of String, String))
            Me.dic = dic
        End Sub
        ''' <summary>
        ''' Stores the matched text under a new token and returns the token as the replacement.
        ''' Adding a token that already exists would throw, which the increment prevents.
        ''' </summary>
        Public Function MatchScriptSave(ByVal m As Match) As String
            i += 1
            Dim resul As String
            resul = String.Format("_MSSWF_{0}_", i)
            dic.Add(resul, m.Value)
            Return resul
        End Function
        ''' <summary>
        ''' Looks the token up exactly as matched; an unknown token raises KeyNotFoundException.
        ''' </summary>
        Public Function MatchScriptReturn(ByVal m As Match) As String
            Return dic.Item(m.Value)
        End Function
    End Class

    ''' <summary>
    ''' Recomputes the length field that precedes each updatePanel or scriptStartupBlock segment in
    ''' an ASP.NET AJAX delta reply. The method is declared without an As clause, so it returns
    ''' Object.
    ''' </summary>
    Private Shared Function TrataAjax(Conteudo As String)
        Events.Raise(EventTypes.Trace, "Render TrataAjax", "Start TrataAjax", EventCodes.Site_Generator_Error, Nothing)
        Try
            ' Only text whose first pipe falls within the first 50 characters and that mentions
            ' updatepanel is treated as a delta reply; anything else is returned as is.
            If Conteudo.IndexOf("|") = -1 OrElse Conteudo.IndexOf("|") > 50 OrElse Conteudo.ToLower.Contains("updatepanel") = False Then
                Return Conteudo
            End If

            Dim tmpArr As String()
            tmpArr = Conteudo.Split("|")
            ' Splitting on pipes also splits any content that itself contains pipes. Each content
            ' piece is summed from index+2, with 1 added back per lost pipe, until the piece two
            ' ahead is a known segment type. Example: "5|updatePanel|p1|ab|cd|12|hiddenField|..."
            ' gives 2, then +1 ("12" is not a type), then +2, stopping at hiddenField, so the
            ' length is 5 for "ab|cd".
            For index = 1 To UBound(tmpArr) - 1
                If tmpArr(index).ToLower = "updatepanel" OrElse tmpArr(index).ToLower = "scriptstartupblock" Then
                    Dim intValor As Long = 0
                    ' A non-numeric length before the type means the layout is not recognised, so
                    ' the whole reply is returned unchanged rather than partly rewritten.
                    If IsNumeric(tmpArr(index - 1)) = False Then
                        Return Conteudo
                    Else
                        For index2 = index + 2 To UBound(tmpArr) - 1

                            intValor += tmpArr(index2).Length
                            If UBound(tmpArr) >= index2 + 2 AndAlso tmpArr(index2 + 2).ToLower <> "hiddenfield" AndAlso tmpArr(index2 + 2).ToLower <> "updatepanel" AndAlso tmpArr(index2 + 2).ToLower <> "scriptstartupblock" AndAlso tmpArr(index2 + 2).ToLower <> "expando" Then

                                intValor += 1
                            Else
                                Exit For
                            End If
                        Next
                        ' Assigning the Long to a String element stores its decimal text.
                        tmpArr(index - 1) = intValor
                    End If
                End If
            Next

            Return Join(tmpArr, "|")
        Finally
            Events.Raise(EventTypes.Trace, "Render TrataAjax", "End TrataAjax", EventCodes.Site_Generator_Error, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Builds description, keywords, author and language meta tags and substitutes them for every
    ''' %%METAVALUES%% occurrence. The description is the page title. It returns the content
    ''' unchanged when there is no current page or title.
    ''' </summary>
    Private Shared Function MetaInfo(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render MetaInfo", "Start MetaInfo", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If
        If Settings.Request.CurrentPage Is Nothing OrElse Settings.Request.CurrentPage.Title Is Nothing Then
            Return ContentString
        End If

        Dim tmpMeta As String
        Dim output As String = ContentString

        tmpMeta = "    <meta name=""description"" content=""" & Web.HttpUtility.HtmlAttributeEncode(Settings.Request.CurrentPage.Title) & """ />" & vbCrLf
        tmpMeta = tmpMeta & " <meta name=""keywords"" content=""" & Web.HttpUtility.HtmlAttributeEncode(Settings.Request.CurrentPage.MetaTags) & """ />" & vbCrLf
        tmpMeta = tmpMeta & " <meta name=""author"" content=""" & Settings.AppSettings.SiteTitle & """ />" & vbCrLf
        tmpMeta = tmpMeta & " <meta name=""language"" content=""" & Settings.Request.CurrentCulture & """ />" & vbCrLf

        Return Replace(output, "%%METAVALUES%%", tmpMeta)

    End Function

    ''' <summary>
    ''' Active only when the PRINT request item equals "AUTO". Request.Item searches the query
    ''' string, form, cookies and server variables.
    ''' </summary>
    <CLSCompliant(False)>
    Private Shared Function PrintHide(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render PrintHide", "Start PrintHide", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If
        If CStr(Web.HttpContext.Current.Request.Item("PRINT")) = "AUTO" Then
            ' The print script goes just before the first closing form tag, found
            ' case-insensitively; with no form tag, no script is added.
            Dim formPos As Integer = ContentString.ToLower.IndexOf("</form")
            If formPos <> -1 Then
                ContentString = ContentString.Substring(0, formPos) & vbCrLf & "<SCRIPT>print();</SCRIPT>" & vbCrLf & ContentString.Substring(formPos)
            End If

            Dim i As Integer = 0
            Dim tmpS As String = ContentString
            ' Each pass searches from the start because the previous block is gone. The cut runs
            ' from the opening marker to the end of "<!--/PRINTHIDE-->", whose length is 17. i is
            ' one past the marker start, so Substring(0, i - 1) keeps everything before it.
            Do While tmpS.IndexOf("<!--PRINTHIDE") <> -1

                i = tmpS.IndexOf("<!--PRINTHIDE") + 1
                tmpS = tmpS.Substring(0, i - 1) + tmpS.Substring(tmpS.IndexOf("<!--/PRINTHIDE-->", i) + 17)

            Loop
            Return tmpS
        Else
            Return ContentString
        End If
    End Function

    ''' <summary>
    ''' Keeps or removes each NAVEGADOR comment block depending on whether the current browser is
    ''' named in its TIPOS list. Requests with no user agent are returned unchanged.
    ''' </summary>
    <CLSCompliant(False)>
    Private Shared Function BrowserHide(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render BrowserHide", "Start BrowserHide", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If
        If Web.HttpContext.Current.Request.UserAgent Is Nothing Then
            Return ContentString
        End If

        Dim TiposStr As String, i As Integer = 0
        Dim output As String = ContentString

        ' When a block is removed, i stays at the cut point and the search resumes there. When a
        ' block is kept, i jumps past its 17-character closing marker, so kept markers stay in the
        ' output and are not revisited.
        Do While output.IndexOf("<!--NAVEGADOR", i) <> -1

            i = output.IndexOf("<!--NAVEGADOR", i) + 1

            ' Takes the text between "TIPOS=" and the next "-->"; for "<!--NAVEGADOR
            ' TIPOS=IE,OPERA-->" this gives "IE,OPERA".
            TiposStr = output.Substring(output.IndexOf("TIPOS=", i) + 6, output.IndexOf("-->", i) - output.IndexOf("TIPOS=", i) - 6)

            Dim should_hide As Boolean = True
            Select Case Library.Settings.CurrentBrowser()
                Case Library.Settings.BrowserType.FIREFOX
                    If TestBrowser(TiposStr, "FIREFOX") Then should_hide = False
                Case Library.Settings.BrowserType.IE
                    If TestBrowser(TiposStr, "IE") Then should_hide = False
                ' IE5 is kept by either an IE5 or an IE entry in the list.
                Case Library.Settings.BrowserType.IE5
                    If TestBrowser(TiposStr, "IE5") Then should_hide = False
                    If TestBrowser(TiposStr, "IE") Then should_hide = False
                Case Library.Settings.BrowserType.NETSCAPE
                    If TestBrowser(TiposStr, "NETSCAPE") Then should_hide = False
                Case Library.Settings.BrowserType.OPERA
                    If TestBrowser(TiposStr, "OPERA") Then should_hide = False
                ' For other browsers the raw browser name from the request capabilities is
                ' compared. Names equal to one of the four known types are never matched here, so
                ' such blocks are hidden.
                Case Library.Settings.BrowserType.Other
                    If Web.HttpContext.Current.Request.Browser.Browser.ToUpper <> "NETSCAPE" And
                    Web.HttpContext.Current.Request.Browser.Browser.ToUpper <> "IE" And
                    Web.HttpContext.Current.Request.Browser.Browser.ToUpper <> "OPERA" And
                    Web.HttpContext.Current.Request.Browser.Browser.ToUpper <> "FIREFOX" Then
                        If TestBrowser(TiposStr, Web.HttpContext.Current.Request.Browser.Browser.ToUpper) Then should_hide = False
                    End If
            End Select
            If should_hide Then
                output = output.Substring(0, i - 1) + output.Substring(output.IndexOf("<!--/NAVEGADOR-->", i) + 17)
            Else
                i = output.IndexOf("<!--/NAVEGADOR-->", i) + 17
            End If
        Loop

        Return output

    End Function

    ''' <summary>
    ''' Case-insensitive exact comparison against each comma-separated item. Items are not trimmed,
    ''' so " OPERA" in "IE, OPERA" does not match "OPERA".
    ''' </summary>
    Private Shared Function TestBrowser(ByVal BrowserArray As String, ByVal Browser As String) As Boolean
        Dim n As Short
        Dim BrowserTiposArray() As String

        BrowserTiposArray = BrowserArray.Split(",")

        For n = 0 To UBound(BrowserTiposArray)

            If BrowserTiposArray(n).ToUpper = Browser.ToUpper Then
                Return True
            End If

        Next
        Return False
    End Function

    ''' <summary>
    ''' The slash-prefixed tokens are replaced first and consume their leading slash. When the
    ''' configured root itself starts with a slash, "/%%PORTAL%%img.gif" then yields a single slash,
    ''' not two. %%ROOTPATH%% is the scheme, "://", the request host without a port, and the root.
    ''' %%RAWURL%% is the full request URL, HTML-encoded.
    ''' </summary>
    Public Shared Function ReplaceDesign(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render ReplaceDesign", "Start ReplaceDesign", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If
        Dim tmpReq As Uri = Web.HttpContext.Current.Request.Url
        Return Replace(Replace(Replace(Replace(Replace(Replace(ContentString, "/%%PORTAL%%", Settings.AppSettings.Paths.Root),
            "/%%CONTENT%%", Settings.AppSettings.Paths.RootContent),
            "%%ROOTPATH%%", Settings.GetResponseScheme & Uri.SchemeDelimiter & tmpReq.Host & Settings.AppSettings.Paths.Root),
            "%%RAWURL%%", Web.HttpUtility.HtmlEncode(tmpReq.ToString)),
            "%%PORTAL%%", Settings.AppSettings.Paths.Root),
            "%%CONTENT%%", Settings.AppSettings.Paths.RootContent)
    End Function

    Public Shared Function ReplaceEnvironment(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render ReplaceEnvironment", "Start ReplaceEnvironment", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If

        Dim tmpStr As New StringBuilder(ContentString)

        ' AddMonths clamps to the last valid day, so on 31 March %%LASTMONTH%% becomes the end of
        ' February.
        tmpStr.Replace("%%LASTMONTH%%", Library.DateTime.ToShortDate(Now.Date.AddMonths(-1)))
        tmpStr.Replace("%%LASTWEEK%%", Library.DateTime.ToShortDate(Now.Date.AddDays(-7)))
        ' DayOfWeek counts Sunday as 0, so on a Wednesday (3) this subtracts three days and gives
        ' that week's Sunday.
        tmpStr.Replace("%%THISWEEK%%", Library.DateTime.ToShortDate(Now.Date.AddDays(-1 * Now.DayOfWeek)))
        tmpStr.Replace("%%LONGDATE%%", Now.ToLongDateString)
        tmpStr.Replace("%%LONGDATETIME%%", Now.ToLongDateString & " " & Now.ToShortTimeString)

        ' The page id tokens and breadcrumbs need a current page; without one they are left in the
        ' text as is.
        If Web.HttpContext.Current IsNot Nothing AndAlso Settings.Request.CurrentPage IsNot Nothing Then
            tmpStr.Replace("%%IDPORTAL%%", Settings.Request.CurrentPage.Area.Portal.Id)
            tmpStr.Replace("%%IDAREA%%", Settings.Request.CurrentPage.Area.Id)
            tmpStr.Replace("%%IDPAGINA%%", Settings.Request.CurrentPage.Id)
            tmpStr.Replace("%%IDPORTALENC%%", Library.Encryption.EncNumber(Settings.Request.CurrentPage.Area.Portal.Id))
            tmpStr.Replace("%%IDAREAENC%%", Library.Encryption.EncNumber(Settings.Request.CurrentPage.Area.Id))
            tmpStr.Replace("%%IDPAGINAENC%%", Library.Encryption.EncNumber(Settings.Request.CurrentPage.Id))

            ' Builds three links, portal > area > page. With portal "p", area "a" and alias "x",
            ' the targets are /p/default.ashx, /p/a/default.ashx and /p/a/x.ashx, and the last
            ' link shows the page title.
            Dim tmpBread As New StringBuilder()
            tmpBread.Append("<A href=""/")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Portal.Name)
            tmpBread.Append("/default.ashx"">")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Portal.Name)
            tmpBread.Append("</A> > ")
            tmpBread.Append("<A href=""/")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Portal.Name)
            tmpBread.Append("/")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Name)
            tmpBread.Append("/default.ashx"">")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Name)
            tmpBread.Append("</A> > ")
            tmpBread.Append("<A href=""/")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Portal.Name)
            tmpBread.Append("/")
            tmpBread.Append(Settings.Request.CurrentPage.Area.Name)
            tmpBread.Append("/")
            tmpBread.Append(Settings.Request.CurrentPage.Alias)
            tmpBread.Append(".ashx"">")
            tmpBread.Append(Settings.Request.CurrentPage.Title)
            tmpBread.Append("</A>")
            tmpStr.Replace("%%BREADCRUMBS%%", tmpBread.ToString)
        End If

        Return tmpStr.ToString

    End Function

    ''' <summary>
    ''' Fills user placeholders under both Portuguese and English token names. It also decides which
    ''' marked sections survive: anonymous visitors lose the INI/FIM and START/END blocks, while
    ''' logged-in users keep their content with the markers stripped.
    ''' </summary>
    Public Shared Function Personalize(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render Personalize", "Start Personalize", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If

        Dim tmpNome As String = "", tmpEmail As String = "", tmpLogin As String = ""
        Dim tmpLogo1 As String = "", tmpLogo2 As String = ""
        Dim output As String = ContentString
        Dim tmpEmpresa As String = MngGlossary.GetText("company")
        Dim usu_info As IUserInfo = Settings.CurrentUser
        ' A missing user or an Id of 0 counts as not logged in; such visitors get empty user
        ' fields and the company text from the glossary.
        If usu_info Is Nothing OrElse usu_info.Id = 0 Then

            Dim i As Integer = 0

            'deixa apenas o conteúdo do usuário não logado
            Do While output.IndexOf("%%INI%%") <> -1

                i = output.IndexOf("%%INI%%") + 1

                ' The cut runs to the end of the 7-character %%FIM%%. An opening marker with no
                ' closing one stops the loop, leaving it and every later marker of that pair in
                ' place.
                If output.IndexOf("%%FIM%%", i) <> -1 Then

                    output = Left(output, i - 1) & output.Substring(output.IndexOf("%%FIM%%", i) + 7)
                Else
                    Exit Do
                End If
            Loop

            Do While output.IndexOf("%%START%%") <> -1

                i = output.IndexOf("%%START%%") + 1

                If output.IndexOf("%%END%%", i) <> -1 Then

                    output = Left(output, i - 1) & output.Substring(output.IndexOf("%%END%%", i) + 7)
                Else
                    Exit Do
                End If
            Loop

        Else

            'retira os comentários da string 
            output = Replace(output, "%%INI%%", "")
            output = Replace(output, "%%FIM%%", "")
            output = Replace(output, "%%START%%", "")
            output = Replace(output, "%%END%%", "")

            tmpNome = Web.HttpUtility.HtmlEncode(usu_info.FullName)
            ' Under Windows authentication the Windows logon replaces the application login.
            If Library.Settings.IsWindowsAuthentication Then
                tmpLogin = Web.HttpUtility.HtmlEncode(usu_info.WinLogon)
            Else
                tmpLogin = Web.HttpUtility.HtmlEncode(usu_info.Login)
            End If
            tmpEmail = Web.HttpUtility.HtmlEncode(usu_info.Email)
            ' A non-blank company on the user overrides the glossary company text.
            If Not String.IsNullOrWhiteSpace(usu_info.Company.Trim) Then
                tmpEmpresa = Web.HttpUtility.HtmlEncode(usu_info.Company.Trim)
            End If

            If Not String.IsNullOrEmpty(usu_info.Image1) Then
                ' Image paths are the users path, the user id, a slash and the file name,
                ' attribute-encoded inside the tag.
                tmpLogo1 = "<IMG SRC=""" & Web.HttpUtility.HtmlAttributeEncode(Settings.AppSettings.Paths.Users & usu_info.Id & "/" & usu_info.Image1) & """ border=""0"" />"
            End If
            If Not String.IsNullOrEmpty(usu_info.Image2) Then
                tmpLogo2 = "<IMG SRC=""" & Web.HttpUtility.HtmlAttributeEncode(Settings.AppSettings.Paths.Users & usu_info.Id & "/" & usu_info.Image2) & """ border=""0"" />"
            End If

        End If

        output = Replace(output, "%%NOME%%", tmpNome)
        output = Replace(output, "%%EMPRESA%%", tmpEmpresa)
        output = Replace(output, "%%LOGO1%%", tmpLogo1)
        output = Replace(output, "%%LOGO2%%", tmpLogo2)
        output = Replace(output, "%%LOGIN%%", tmpLogin)
        output = Replace(output, "%%EMAIL%%", tmpEmail)

        output = Replace(output, "%%NAME%%", tmpNome)
        output = Replace(output, "%%COMPANY%%", tmpEmpresa)
        output = Replace(output, "%%IMAGE1%%", tmpLogo1)
        output = Replace(output, "%%IMAGE2%%", tmpLogo2)

        Return output
    End Function

    ''' <summary>
    ''' Applies literal replacements from the RenderConstants setting, written as "from:to" pairs
    ''' separated by semicolons. Entries without a colon are skipped, and only the first two colon
    ''' parts are used, so "a:b:c" replaces "a" with "b". Any exception is logged and the original
    ''' content is returned.
    ''' </summary>
    Private Shared Function ReplaceConstants(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render ReplaceConstants", "Start ReplaceConstants", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If

        Dim output As String
        Dim lista As String = Library.Settings.GetSetting("RenderConstants", "")

        If String.IsNullOrEmpty(lista) Then
            Return ContentString
        End If

        Try

            Dim tmpStr() As String
            Dim tmpStr2() As String

            tmpStr = lista.Split(";"c)
            If tmpStr Is Nothing Then
                Return ContentString
            Else
                output = ContentString
                Dim index As Short
                For index = 0 To UBound(tmpStr)

                    If tmpStr(index).IndexOf(":") <> -1 Then
                        tmpStr2 = tmpStr(index).Split(":"c)
                        output = Replace(output, tmpStr2(0), tmpStr2(1))
                    End If

                Next
            End If
            Return output

        Catch ex As Exception

            Events.Raise(Monitoring.EventTypes.Error, "PortalCore.Render.ReplaceConstants", ex.ToString, Monitoring.EventCodes.Site_Generator_Error, ex)
            Return ContentString
        End Try
    End Function

    ''' <summary>
    ''' Hides blocks by date. DTENTRADA blocks are removed while their date is after today, DTSAIDA
    ''' blocks once it is today or earlier, STARTDATE blocks while their date and time are later
    ''' than now, and ENDDATE blocks once that moment has passed. Dates are read as dd/MM/yyyy from
    ''' the DT= value inside the opening comment.
    ''' </summary>
    Private Shared Function DateHide(ByVal ContentString As String) As String
        Events.Raise(EventTypes.Trace, "Render DateHide", "Start DateHide", EventCodes.Site_Generator_Error, Nothing)
        If ContentString = "" Then
            Return ""
        End If

        Dim tmpDate As String, i As Integer = 0
        Dim output As String = ContentString

        Do While output.IndexOf("<!--DTENTRADA", i) <> -1

            i = output.IndexOf("<!--DTENTRADA", i) + 1

            tmpDate = output.Substring(output.IndexOf("DT=", i) + 3, output.IndexOf("-->", i) - output.IndexOf("DT=", i) - 3)

            ' An unparsable date keeps the block. Moving i to the closing marker makes the next
            ' search start after this block.
            If Library.DateTime.isDateReg(tmpDate, "dd/MM/yyyy") AndAlso Library.DateTime.cDateReg(tmpDate, "dd/MM/yyyy") > Now.Date Then

                output = output.Substring(0, i - 1) + output.Substring(output.IndexOf("<!--/DTENTRADA-->", i) + 17)
            Else
                i = output.IndexOf("<!--/DTENTRADA-->", i)
            End If
        Loop

        i = 0
        Do While output.IndexOf("<!--DTSAIDA", i) <> -1

            i = output.IndexOf("<!--DTSAIDA", i) + 1

            tmpDate = output.Substring(output.IndexOf("DT=", i) + 3, output.IndexOf("-->", i) - output.IndexOf("DT=", i) - 3)

            If Library.DateTime.isDateReg(tmpDate, "dd/MM/yyyy") AndAlso Library.DateTime.cDateReg(tmpDate, "dd/MM/yyyy") <= Now.Date Then

                ' The 15-character closing marker "<!--/DTSAIDA-->" is removed along with the
                ' block.
                output = output.Substring(0, i - 1) + output.Substring(output.IndexOf("<!--/DTSAIDA-->", i) + 15)
            Else
                i = output.IndexOf("<!--/DTSAIDA-->", i)
            End If
        Loop

        Dim tmpDate2 As Date

        Dim tmpTime As String
        i = 0
        Do While output.IndexOf("<!--STARTDATE", i) <> -1

            i = output.IndexOf("<!--STARTDATE", i) + 1

            tmpDate = output.Substring(output.IndexOf("DT=", i) + 3, output.IndexOf("-->", i) - output.IndexOf("DT=", i) - 3)

            tmpTime = ""
            ' An optional time follows the 10-character date and a space. "25/12/2030 08:30:00"
            ' splits into the date "25/12/2030" and the time "08:30:00". Only an 8-character time
            ' is applied, as hours, minutes and seconds; otherwise midnight is used.
            If tmpDate.Length > 11 Then
                tmpTime = tmpDate.Substring(11)
                tmpDate = tmpDate.Replace(tmpTime, "").Trim
            End If

            If Library.DateTime.isDateReg(tmpDate, "dd/MM/yyyy") Then

                tmpDate2 = Library.DateTime.cDateReg(tmpDate, "dd/MM/yyyy")
                If tmpTime.Length = 8 Then
                    tmpDate2 = tmpDate2.AddHours(CDbl(tmpTime.Split(":"c)(0)))
                    tmpDate2 = tmpDate2.AddMinutes(CDbl(tmpTime.Split(":"c)(1)))
                    tmpDate2 = tmpDate2.AddSeconds(CDbl(tmpTime.Split(":"c)(2)))
                End If

                ' A block that is kept leaves i one past its marker, so the next search finds the
                ' following STARTDATE marker.
                If tmpDate2 > Now() Then

                    output = output.Substring(0, i - 1) + output.Substring(output.IndexOf("<!--/STARTDATE-->", i) + 17)
                End If
            Else
                i = output.IndexOf("<!--/STARTDATE-->", i)
            End If
        Loop

        i = 0
        Do While output.IndexOf("<!--ENDDATE", i) <> -1

            i = output.IndexOf("<!--ENDDATE", i) + 1

            tmpDate = output.Substring(output.IndexOf("DT=", i) + 3, output.IndexOf("-->", i) - output.IndexOf("DT=", i) - 3)

            tmpTime = ""
            If tmpDate.Length > 11 Then
                tmpTime = tmpDate.Substring(11)
                tmpDate = tmpDate.Replace(tmpTime, "").Trim
            End If

            If Library.DateTime.isDateReg(tmpDate, "dd/MM/yyyy") Then

                tmpDate2 = Library.DateTime.cDateReg(tmpDate, "dd/MM/yyyy")
                If tmpTime.Length = 8 Then
                    tmpDate2 = tmpDate2.AddHours(CDbl(tmpTime.Split(":"c)(0)))
                    tmpDate2 = tmpDate2.AddMinutes(CDbl(tmpTime.Split(":"c)(1)))
                    tmpDate2 = tmpDate2.AddSeconds(CDbl(tmpTime.Split(":"c)(2)))
                End If

                ' ENDDATE mirrors STARTDATE but removes the block once the moment is now or
                ' earlier, cutting through the 15-character closing marker.
                If tmpDate2 <= Now() Then

                    output = output.Substring(0, i - 1) + output.Substring(output.IndexOf("<!--/ENDDATE-->", i) + 15)
                End If
            Else
                i = output.IndexOf("<!--/ENDDATE-->", i)
            End If
        Loop

        Return output
    End Function
End Class
