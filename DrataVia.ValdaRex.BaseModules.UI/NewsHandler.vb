' Serves an XML feed of news items, optionally filtered by section IDs, with a title, subtitle,
' category, link, image, teaser and date for each item. ProcessRequest reads the query values and
' builds a cache key from them and the current user. On a miss it builds the XML under a shared
' lock, checking the cache again inside the lock. GetOutputContent queries the news list and
' section names and writes the XML, calling SetURL for each item's link. The finished text is kept
' in the server cache, while the HTTP response itself is marked non-cacheable.
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.ValdaRex.BaseModules.Management.CentralNoticias
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management
Public Class NewsHandler
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' One lock shared by every instance and every cache key, so requests building different keys
    ''' also wait on each other.
    ''' </summary>
    Private Shared syncObject As New Object

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' One instance can be reused across requests because ProcessRequest keeps all
            ' per-request state in locals; the only shared field is the lock.
            Return True
        End Get
    End Property

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Dim appRequest As System.Web.HttpRequest = context.Request
        Dim appResponse As System.Web.HttpResponse = context.Response
        Dim appCurrent As System.Web.HttpApplication = context.ApplicationInstance
        Dim editoriasIDs As String = String.Empty

        Dim retPageId As Integer = 0
        Dim viewPageId As Integer = 0
        Dim itemCount As Integer = 5
        Dim outputContent As String = String.Empty

        ' Missing or non-numeric values keep the defaults: 0 for page IDs, which GetOutputContent
        ' replaces with the home page, and 5 items. IsNumeric accepts decimals, which CInt rounds,
        ' so "2.5" becomes 2.
        If (Not String.IsNullOrEmpty(appRequest.Item("RETPAGEID")) AndAlso IsNumeric(appRequest.Item("RETPAGEID"))) Then retPageId = CInt(appRequest.Item("RETPAGEID"))
        If (Not String.IsNullOrEmpty(appRequest.Item("VIEWPAGEID")) AndAlso IsNumeric(appRequest.Item("VIEWPAGEID"))) Then viewPageId = CInt(appRequest.Item("VIEWPAGEID"))
        If (Not String.IsNullOrEmpty(appRequest.Item("ITEMCOUNT")) AndAlso IsNumeric(appRequest.Item("ITEMCOUNT"))) Then itemCount = CInt(appRequest.Item("ITEMCOUNT"))
        ' Decrypted here; GetOutputContent decrypts again only if the result is non-numeric and
        ' contains a comma.
        If (Not String.IsNullOrEmpty(appRequest.Item("EDITORIAS"))) Then editoriasIDs = Encryption.DecQueryStr(appRequest.Item("EDITORIAS"))

        ' Example: RETPAGEID=3, no VIEWPAGEID or ITEMCOUNT, EDITORIAS decrypting to "4,7", user 12
        ' gives "WFCENTRAL.META.NEWSHANDLER.3.0.5.4,7.USER_12". The key uses the values before the
        ' home-page fallback, so 0 and the explicit home page ID are cached separately.
        Dim cacheKey As New System.Text.StringBuilder("WFCENTRAL.META.NEWSHANDLER")

        cacheKey.AppendFormat(".{0}", retPageId)
        cacheKey.AppendFormat(".{0}", viewPageId)
        cacheKey.AppendFormat(".{0}", itemCount)
        cacheKey.AppendFormat(".{0}", editoriasIDs)

        ' Logged-in users get their own entry; all anonymous requests share one.
        If (Not ValdaRex.Management.Settings.CurrentUser Is Nothing) AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 Then
            cacheKey.AppendFormat(".USER_{0}", ValdaRex.Management.Settings.CurrentUser.Id)
        Else
            cacheKey.Append(".ANONYMOUS")
        End If

        ' An empty string counts as a miss, so empty output would be rebuilt on every request.
        outputContent = Tools.GetFromCache(cacheKey.ToString())

        If String.IsNullOrEmpty(outputContent) Then

            SyncLock syncObject

                ' Read again inside the lock because another request may have filled the entry
                ' while this one waited; without this the XML would be built twice.
                outputContent = Tools.GetFromCache(cacheKey.ToString())

                If String.IsNullOrEmpty(outputContent) Then

                    outputContent = GetOutputContent(retPageId, viewPageId, itemCount, editoriasIDs)

                    Tools.SaveToCache(cacheKey.ToString(), outputContent, "WFCENTRAL.NEWS.FULLLIST", True)

                End If

            End SyncLock

        End If

        ' The expiry in the past and the no-cache setting stop clients and proxies from keeping
        ' the feed, so freshness depends only on the server cache.
        appResponse.Cache.SetExpires(Date.Now.AddMinutes(-1))
        appResponse.Cache.SetCacheability(HttpCacheability.NoCache)
        appResponse.Cache.SetValidUntilExpires(False)
        appResponse.ContentType = "text/xml"

        appResponse.Write(outputContent)
        appResponse.OutputStream.Flush()

        appCurrent.Response.StatusCode = 200
        ' CompleteRequest skips the remaining pipeline events, and Response.End stops processing
        ' of this request after the flush.
        appCurrent.CompleteRequest
        appResponse.End()
    End Sub

    ''' <summary>
    ''' Editorias may arrive encrypted or plain. Only numeric IDs reach the news query, as strings
    ''' in an ArrayList.
    ''' </summary>
    Private Function GetOutputContent(ByVal RetPageId As Integer, ByVal ViewPageId As Integer, ByVal ItemCount As Integer, ByVal Editorias As String)

        Dim valEditorias As New ArrayList
        Dim ResultSet As IEnumerable(Of NoticiaViewModel)
        Dim Editorias_List As IEnumerable(Of ValueObjects.Editoria)

        If (Not String.IsNullOrEmpty(Editorias)) Then
            If (Not IsNumeric(Editorias) AndAlso Editorias.IndexOf(",") <> -1) Then
                Editorias = Encryption.DecQueryStr(Editorias)
            End If
            ' Example: "4,,x,7" yields "4" and "7", because empty and non-numeric pieces are
            ' dropped. A single non-numeric value leaves the list empty.
            If (Editorias.IndexOf(",") <> -1) Then
                Dim arrEditorias() As String = Editorias.Split(",")
                For i As Integer = 0 To UBound(arrEditorias)
                    If arrEditorias(i) <> "" AndAlso IsNumeric(arrEditorias(i)) Then
                        valEditorias.Add(arrEditorias(i))
                    End If
                Next
            Else
                If (IsNumeric(Editorias)) Then
                    valEditorias.Add(Editorias)
                End If
            End If
        End If

        If RetPageId = 0 Then
            RetPageId = ValdaRex.Management.Settings.AppSettings.HomePageId
        End If
        If ViewPageId = 0 Then
            ViewPageId = ValdaRex.Management.Settings.AppSettings.HomePageId
        End If

        ' The return URL is encrypted once and shared by every link. viewURL ends with
        ' "&CTRNOTID=", so SetURL only appends the encrypted news ID.
        Dim retURL As String = Encryption.EncQueryStr(ValdaRex.Management.PortalPage.GetURL(RetPageId))
        Dim viewURL As String = ValdaRex.Management.PortalPage.GetURL(ViewPageId) & "?CTRRETURL=" & retURL & "&CTRNOTID="

        ResultSet = Nothing
        ResultSet = Management.Noticia.ListNonPaged(False, ItemCount, 1, 1, valEditorias, "", Nothing, Nothing, "", 0)

        Editorias_List = Management.Editoria.List()
        ' Maps section Id to name for category lookups; a duplicate Id would make Add throw.
        Dim EditoriasCacheList As New Dictionary(Of Integer, String)

        For i As Integer = 0 To Editorias_List.Count - 1
            EditoriasCacheList.Add(Editorias_List(i).Id, Editorias_List(i).Nome)
        Next

        Dim outputContent As New System.Text.StringBuilder("<?xml version=""1.0""?>")

        Dim hasDefault As Boolean

        outputContent.Append(vbCrLf)
        outputContent.Append("<noticias>")
        outputContent.Append(vbCrLf)

        ' Text fields are wrapped in CDATA so markup in news content is not parsed as XML.
        For i As Integer = 0 To ResultSet.Count - 1

            outputContent.Append("   <noticia>")
            outputContent.Append(vbCrLf)

            outputContent.Append(String.Format("       <titulo><![CDATA[{0}]]></titulo>", ResultSet(i).Titulo))
            outputContent.Append(vbCrLf)

            outputContent.Append(String.Format("       <subtitulo><![CDATA[{0}]]></subtitulo>", ResultSet(i).Subtitulo))
            outputContent.Append(vbCrLf)

            ' Only the first section ID found in the dictionary becomes the item's single
            ' category; if none matches, a one-space category is written instead.
            Dim EditoriasArray() As String = ResultSet(i).Editorias.Split(",")

            hasDefault = False

            If (Not EditoriasArray Is Nothing) Then
                For x As Integer = 0 To UBound(EditoriasArray)
                    If Not String.IsNullOrEmpty(EditoriasArray(x)) AndAlso EditoriasCacheList.ContainsKey(EditoriasArray(x)) Then
                        outputContent.Append(String.Format("       <categoria><![CDATA[{0}]]></categoria>", EditoriasCacheList(EditoriasArray(x))))
                        hasDefault = True
                        Exit For
                    End If
                Next
            End If
            If (Not hasDefault) Then
                outputContent.Append(String.Format("       <categoria><![CDATA[{0}]]></categoria>", " "))
            End If
            outputContent.Append(vbCrLf)

            outputContent.Append(String.Format("       <link><![CDATA[{0}]]></link>", SetURL(ResultSet(i), viewURL, retURL)))
            outputContent.Append(vbCrLf)

            ' Image URL is the site URL, then the news folder path for the item's Id, then the
            ' banner file name.
            outputContent.Append(String.Format("       <imagem><![CDATA[{0}]]></imagem>", ValdaRex.Management.Settings.Request.SiteURL & Tools.NewsPath(ResultSet(i).Id) & ResultSet(i).ImgBanner))
            outputContent.Append(vbCrLf)

            outputContent.Append(String.Format("       <chamada><![CDATA[{0}]]></chamada>", ResultSet(i).OlhoNoticia))
            outputContent.Append(vbCrLf)

            ' Short date and short time joined by a space.
            outputContent.Append(String.Format("       <data><![CDATA[{0}]]></data>", DateTime.ToShortDate(ResultSet(i).Criacao) & " " & ResultSet(i).Criacao.ToShortTimeString))
            outputContent.Append(vbCrLf)

            outputContent.Append("   </noticia>")
            outputContent.Append(vbCrLf)

        Next

        outputContent.Append("</noticias>")
        outputContent.Append(vbCrLf)

        Return outputContent.ToString()

    End Function

    ''' <summary>
    ''' A news item with its own PageId above 0 links to that page with the same CTRRETURL and
    ''' CTRNOTID parameters. Otherwise it uses the shared view page; for example, PageId 0 yields
    ''' viewURL followed by the encrypted Id.
    ''' </summary>
    Private Function SetURL(ByVal Noticia As NoticiaViewModel, ByVal ViewURL As String, ByVal ReturnURL As String)
        If (Noticia.PageId > 0) Then
            Return DrataVia.ValdaRex.Management.PortalPage.GetURL(Noticia.PageId) & "?CTRRETURL=" & ReturnURL & "&CTRNOTID=" & Encryption.EncNumber(Noticia.Id)
        Else
            Return ViewURL & Encryption.EncNumber(Noticia.Id)
        End If
    End Function

End Class
