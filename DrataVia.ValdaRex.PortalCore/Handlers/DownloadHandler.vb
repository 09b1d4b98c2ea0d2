' Builds encrypted download links and serves the files they point to. GetLink joins the file path,
' an expiry stamp, reader roles and, optionally, the current user id, module guid and serialized
' source context with Constants.DummyChar. It then encrypts the result and appends it as the
' params query value of the handler page. ProcessRequest decrypts that value and splits it on the
' same separator. It sends the user to AccessDenied.htm unless the user, expiry, file and roles
' pass, and a registered download provider may take over before the file is streamed. Both sides
' rely on the shared RestrictUser flag to agree where the optional fields sit.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Providers
Imports DrataVia.Library
Imports Settings = DrataVia.Library.Settings

Namespace Handlers

Public Class DownloadHandler
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' The shared constructor reads this once, so a changed setting only applies after the
    ''' application restarts, and links made under one value are parsed with different field
    ''' positions under the other.
    ''' </summary>
    Private Shared Property RestrictUser As Boolean

    Shared Sub New()
        RestrictUser = Settings.GetSetting(Of Boolean)("ValdaRex.DownloadHandler.RestrictUser", False)
    End Sub

    ''' <summary>
    ''' Returns the current user's id as text, or "ANY" when no user is known, so links made without
    ''' a user still carry a comparable value in the user field.
    ''' </summary>
    Private Shared Function GetCurrentUserId() As String
        Dim currentUserId As String = "ANY"
        Dim currentUser As DrataVia.Objects.Interfaces.IUserInfo = Management.Settings.CurrentUser
        If currentUser IsNot Nothing Then currentUserId = currentUser.Id.ToString()
        Return currentUserId
    End Function

    ''' <summary>
    ''' Gets a download link (download url).
    ''' </summary>
    ''' <param name="downloadURL">Url for download</param>
    ''' <param name="ExpireDate">When this link is no longer valid. In case none is provided, does not expire</param>
    ''' <param name="Readers">Roles that can download this file. In case none is provided, all users can download it.</param>
    Public Overloads Shared Function GetLink(downloadURL As String, Optional ExpireDate As Date = Nothing, Optional Readers As String = "") As String
        Return GetLink(downloadURL, Guid.Empty, Nothing, ExpireDate, Readers)
    End Function

    ''' <summary>
    ''' Gets a download link (download url).
    ''' </summary>
    ''' <param name="downloadURL">Url for download</param>
    ''' <param name="moduleGuid">ModuleGuid (from ModuleUDT) that this file is associated to (when uploaded by modules). If Guid.Empty is provided it will be ignored.</param>
    ''' <param name="ExpireDate">When this link is no longer valid. In case none is provided, does not expire</param>
    ''' <param name="Readers">Roles that can download this file. In case none is provided, all users can download it.</param>
    Public Overloads Shared Function GetLink(downloadURL As String, moduleGuid As Guid, sourceContext As FileDownloadSourceContext, Optional ExpireDate As Date = Nothing, Optional Readers As String = "") As String
        ' Fields are, in order: path, expiry, readers, the user id when RestrictUser is on, then
        ' module guid and source context only when a module guid is given. For example, with
        ' RestrictUser on and a guid, splitting yields six entries.
        Dim fullParams As String = downloadURL & Constants.DummyChar
        ' An unset Date equals Nothing, which marks the link as never expiring.
        If ExpireDate = Nothing Then
            fullParams &= "NOEXPIRE" & Constants.DummyChar
        Else
            ' Twelve digits at minute precision, in the same format ProcessRequest uses for the
            ' current time when it checks expiry.
            fullParams &= ExpireDate.ToString("yyyyMMddHHmm") & Constants.DummyChar
        End If
        fullParams &= Readers
        If RestrictUser Then fullParams &= Constants.DummyChar & GetCurrentUserId()
        If moduleGuid <> Guid.Empty Then
            fullParams &= Constants.DummyChar & moduleGuid.ToString()
            ' The context slot is always written after a guid, empty when no context is given, so
            ' the guid is never the last field by accident.
            fullParams &= Constants.DummyChar & If(sourceContext IsNot Nothing, sourceContext.Serialize(), String.Empty)
        End If
        Dim encrypted As String = Encryption.EncQueryStr(fullParams)
        Dim PortalSetting_HandlerName As String = Settings.GetSetting(Of String)("ValdaRex.DownloadHandlerName", "downloadfile.aspx")
        Return Management.Settings.AppSettings.Paths.Root & PortalSetting_HandlerName & "?params=" & encrypted
    End Function


    ''' <summary>
    ''' Each failed check calls Redirect, which ends the response, so later steps run only when
    ''' every earlier check passed.
    ''' </summary>
    Public Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim request As System.Web.HttpRequest = context.Request
        Dim response As System.Web.HttpResponse = context.Response
        Dim AccessDeniedPage As String = Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm"
        Dim url As String = request("Params")

        If url = "" Then
            response.Redirect(AccessDeniedPage)
        End If
        Dim decryptedURL As String = Library.Encryption.DecQueryStr(url)

        If decryptedURL.IndexOf(DrataVia.ValdaRex.ValueObjects.Constants.DummyChar) = -1 Then response.Redirect(AccessDeniedPage)
        Dim p As String() = decryptedURL.Split(DrataVia.ValdaRex.ValueObjects.Constants.DummyChar)

        ' At least path, expiry and readers must be present, plus the user id when RestrictUser is
        ' on.
        Dim paramsC As Integer = IIf(RestrictUser, 4, 3)
        If p.Length < paramsC Then response.Redirect(AccessDeniedPage)

        If RestrictUser Then
            ' The link only works for the user who generated it; a link carrying "ANY" matches
            ' only a request with no current user.
            If GetCurrentUserId() <> p(3) Then response.Redirect(AccessDeniedPage)
        End If

        If p(1) <> "NOEXPIRE" Then
            If Not IsNumeric(p(1)) Then response.Redirect(AccessDeniedPage)
            Dim expirateDate As Double = CDbl(p(1))
            If expirateDate < Now.AddSeconds(-5).ToString("yyyyMMddHHmm") Then
                response.Redirect(AccessDeniedPage)
            End If
        End If

        Dim filename As String = p(0)
        Dim displayfilename As String = filename
        ' For example, files/docs/report.pdf is offered as report.pdf.
        If filename.IndexOf("/") <> -1 Then displayfilename = filename.Substring(filename.LastIndexOf("/") + 1)
        ' A "#" separates the stored path from the name shown to the user, so a/b.pdf#Report.pdf
        ' serves a/b.pdf named Report.pdf.
        If filename.Contains("#") Then
            Dim arr As String() = filename.Split("#")
            filename = arr(0)
            displayfilename = arr(1)
        End If
        If filename = "" Then response.Redirect(AccessDeniedPage)
        If Not System.IO.File.Exists(context.Server.MapPath(filename)) Then
            response.Redirect(AccessDeniedPage)
        End If
        ' An empty readers field means any user may download.
        If p(2) <> "" Then
            If Not Security.User.IsInRoles(p(2), True, False) Then response.Redirect(AccessDeniedPage)
        End If

        Dim downloadProvider = FileDownloadProvider.GetProvider()
        If downloadProvider IsNot Nothing Then
            ' The module guid is at index 3, or at index 4 when the user id field comes before it;
            ' the source context follows directly after.
            Dim p_ModuleGuid As Integer = If(RestrictUser, 4, 3)
            Dim moduleGuid As Guid = Guid.Empty
            Dim sourceContext As FileDownloadSourceContext = Nothing
            If p.Length > p_ModuleGuid Then
                ' An unparsable guid leaves Guid.Empty.
                Guid.TryParse(p(p_ModuleGuid), moduleGuid)
                If p.Length > p_ModuleGuid + 1 Then
                    sourceContext = FileDownloadSourceContext.Deserialize(p(p_ModuleGuid + 1))
                End If
            End If
            Dim args As New FileDownloadArgs() With {.FileName = displayfilename, .FilePath = context.Server.MapPath(filename), .ModuleGuid = moduleGuid, .SourceContext = sourceContext}
            ' A True result means the provider has handled the request, so the file is not sent
            ' here.
            If downloadProvider.OnBeforeDownload(args) Then
                Exit Sub
            End If
        End If

        response.Clear()
        response.AddHeader("Content-Disposition", String.Format("attachment; filename=""{0}""", displayfilename))
        response.AddHeader("X-Content-Type-Options", "nosniff")
        ' Content-Length comes from the file on disk, and TransmitFile sends the file without
        ' loading it into memory.
        response.AddHeader("Content-Length", New System.IO.FileInfo(context.Server.MapPath(filename)).Length.ToString())
        response.ContentType = "application/octet-stream"

        response.TransmitFile(context.Server.MapPath(filename))
        response.End()
    End Sub

    ''' <summary>
    ''' Reusable because the handler keeps no per-request instance state; its only stored setting is
    ''' shared.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

End Class
End Namespace
