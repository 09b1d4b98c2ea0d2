' Serves text content assembled from server files as HTTP responses that support conditional GET.
' Derived controllers build a ContentInfo with ReadFile, AddFiles and the ContentInfo.Add
' overloads, and pass a builder to GetContent. GetContent caches the result in HttpRuntime.Cache
' with a dependency on every listed file, so the entry is dropped when any of those files changes.
' Process then turns the ContentInfo into a 204, 200 or 304 response. LastModified is stored as
' whole UTC seconds, which lets it be compared directly with the If-Modified-Since header.
Imports System.Net.Http
Imports System.Text
Imports System.Web.Http
Imports DrataVia.Providers
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Web.Caching
Imports System.Web
Imports System.Web.Hosting
Imports System.IO

Public MustInherit Class ThemeControllerBase
    Inherits ApiController

    ''' <summary>
    ''' Null or blank content gives 204. Otherwise the response is 200 with the body and
    ''' Last-Modified, or 304 when the client's copy is not older. The no-cache headers below are
    ''' added to all three results.
    ''' </summary>
    Protected Function Process(content As ContentInfo, contenttype As String) As HttpResponseMessage
        ' Return empty string to hide a missing or deleted theme.
        Dim result As HttpResponseMessage = Me.Request.CreateResponse(HttpStatusCode.NoContent)
        If Not String.IsNullOrWhiteSpace(content?.Content) Then
            ' For example, with content at 10:00:05 an If-Modified-Since of 10:00:05 gives 304,
            ' and one of 10:00:04 gives 200.
            If CheckChangedSince(content, Me.Request.Headers.IfModifiedSince) Then
                ' Send content and last-modified.
                Dim stringcontent = New StringContent(content.Content, Encoding.UTF8, contenttype)
                stringcontent.Headers.LastModified = content.LastModified
                result = New HttpResponseMessage(HttpStatusCode.OK) With {.Content = stringcontent}
            Else
                ' Signal that browser's cached copy can be reused.
                result = Me.Request.CreateResponse(HttpStatusCode.NotModified)
            End If
        End If
        ' Instruct browsers not to cache a theme aggregation.
        result.Headers.CacheControl = New CacheControlHeaderValue() With {
                .NoCache = True,
                .[Private] = True,
                .MaxAge = TimeSpan.Zero
            }
        Return result
    End Function
    ''' <summary>
    ''' Returns True when the header is absent or the content is strictly newer, so equal times
    ''' count as unchanged.
    ''' </summary>
    Private Function CheckChangedSince(sitetheme As ContentInfo, changedsince As DateTimeOffset?) As Boolean
        Return Not changedsince.HasValue OrElse
            sitetheme.LastModified > changedsince.Value
    End Function
    ''' <summary>
    ''' Returns the cached entry, or calls the generator on a miss, and returns Nothing for a blank
    ''' key or a missing generator. Only non-blank content is cached, so an empty result makes the
    ''' generator run again on each request.
    ''' </summary>
    Protected Function GetContent(key As String, generator As Func(Of ContentInfo)) As ContentInfo
        If Not String.IsNullOrWhiteSpace(key) AndAlso generator IsNot Nothing Then
            Dim sitetheme As ContentInfo = TryCast(HttpRuntime.Cache(key), ContentInfo)
            If sitetheme Is Nothing Then
                sitetheme = generator.Invoke()
                If Not String.IsNullOrWhiteSpace(sitetheme?.Content) Then
                    ' ToArray is called on Filenames, so the generator must fill it whenever the
                    ' content is non-blank.
                    HttpRuntime.Cache.Insert(key, sitetheme, New CacheDependency(sitetheme.Filenames.ToArray()))
                End If
            End If
            Return sitetheme
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Treats the name as a physical path if that file exists, and otherwise as a virtual path.
    ''' Returns Nothing when no file is found or reading throws.
    ''' </summary>
    Protected Function ReadFile(filename As String) As ContentInfo
        ' Add the content and latest modification of the file if it exists.
        ' Returns the merged result.
        Dim result As ContentInfo = Nothing
        Try
            ' Use MapPath for server file access.
            Try
                ' A physical path that stands is used as given (MapPath would map it as a virtual path on
                ' a host whose physical paths start with "/"); if MapPath fails, the name is used as given.
                If Not File.Exists(filename) Then filename = HostingEnvironment.MapPath(filename)
            Catch
                ' Leave filename unmapped.
            End Try
            Dim extension As String = Path.GetExtension(filename)
            Dim filetype As String = String.Empty
            ' Process file if it exists.
            If File.Exists(filename) Then
                ' LastWriteTime is local time; the LastModified setter converts it to UTC whole
                ' seconds.
                result = New ContentInfo() With {
                    .Content = filetype + File.ReadAllText(filename),
                    .LastModified = New FileInfo(filename).LastWriteTime,
                    .Filenames = {filename}
                }
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Maps the virtual directory and appends each matching file to result, each preceded by CRLF.
    ''' It keeps the newest write time and extends Filenames. With no matches the input is returned
    ''' as it was, possibly Nothing.
    ''' </summary>
    Protected Function AddFiles(result As ContentInfo, path As String, filter As String) As ContentInfo
        ' Add the content and latest modification of the files.
        ' Returns the merged result.
        Dim files As String() = Directory.GetFiles(HostingEnvironment.MapPath(path), filter)
        If files IsNot Nothing AndAlso files.Any() Then
            ' A null result is replaced only when there is at least one file to add.
            result = If(result, New ContentInfo())
            Dim filenames = New List(Of String)()
            If result.Filenames IsNot Nothing Then
                filenames.AddRange(result.Filenames)
            End If
            ' Sorting by full path keeps the concatenation order stable; for example, b.css and
            ' a.css are added as a.css then b.css.
            For Each filename As String In files.OrderBy(Function(item) item)
                Dim extension As String = System.IO.Path.GetExtension(filename)
                Dim filetype As String = String.Empty

                ' Add file content to result.
                result.Content = (If(result.Content, String.Empty) + vbCrLf) +
                          filetype + File.ReadAllText(filename)
                ' Remember latest last write time.
                Dim writtentime As DateTime = New FileInfo(filename).LastWriteTime
                ' For example, if the existing value is 09:00 and the file was written at 09:30,
                ' the result becomes 09:30; an older file leaves it unchanged.
                If result.LastModified < writtentime Then result.LastModified = writtentime
                filenames.Add(filename)
            Next
            result.Filenames = filenames.ToArray()
        End If
        Return result
    End Function
#Region "Supporting Classes"
    ''' <summary>
    ''' Holds the accumulated text of a theme, its newest modification time and the files it came
    ''' from; the file list drives the cache dependency.
    ''' </summary>
    Protected Class ContentInfo
        ''' <summary>
        ''' Appends each non-null resource after a CRLF, keeps the latest time and merges file
        ''' names, skipping blank and duplicate names.
        ''' </summary>
        Public Sub Add(items As IEnumerable(Of ThemeResourceProviderBase.ResourceInfo))
            If items?.Any() Then
                For Each info As ThemeResourceProviderBase.ResourceInfo In items

                    If info IsNot Nothing Then
                        Content = If(Content, String.Empty) + vbCrLf +
                                        If(info.Content, String.Empty)
                        If LastModified < info.LastModified Then LastModified = info.LastModified
                        If info.Filenames?.Any() Then
                            ' When Filenames is already a List(Of String), it is extended in place
                            ' rather than copied.
                            Dim list = If(TryCast(Filenames, List(Of String)),
                                       New List(Of String)(If(Filenames, Enumerable.Empty(Of String)())))
                            For Each filename As String In info.Filenames
                                If Not String.IsNullOrWhiteSpace(filename) AndAlso
                               Not list.Contains(filename) Then list.Add(filename)
                            Next
                            Filenames = list
                        End If
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Works like the resource overload, but always copies the file list and does not skip
        ''' blank names.
        ''' </summary>
        Public Sub Add(ParamArray items As ContentInfo())
            ' Add the contents of other themes.
            If items?.Any() Then
                For Each theme As ContentInfo In items
                    If theme IsNot Nothing Then
                        Content = If(Content, String.Empty) + vbCrLf +
                                        If(theme.Content, String.Empty)
                        If LastModified < theme.LastModified Then LastModified = theme.LastModified
                        If theme.Filenames?.Any() Then
                            Dim list = New List(Of String)(If(Filenames, Enumerable.Empty(Of String)()))
                            For Each filename As String In theme.Filenames
                                If Not list.Contains(filename) Then list.Add(filename)
                            Next
                            Filenames = list
                        End If
                    End If
                Next
            End If
        End Sub

        Private _last As DateTimeOffset
        ''' <summary>
        ''' The default value is DateTimeOffset.MinValue, so the first real time compared in an Add
        ''' or AddFiles replaces it.
        ''' </summary>
        Public Property LastModified As DateTimeOffset
            Get
                Return _last
            End Get
            Set(value As DateTimeOffset)
                ' Drops sub-second precision to match HTTP dates; for example, 10:00:05.789 +02:00
                ' is stored as 08:00:05 +00:00.
                Dim utc = value.UtcDateTime
                _last = New DateTimeOffset(utc.Year, utc.Month, utc.Day,
                                   utc.Hour, utc.Minute, utc.Second,
                                   TimeSpan.Zero)
            End Set
        End Property
        Public Property Content As String
        Public Property Filenames As IEnumerable(Of String)
    End Class
#End Region
End Class
