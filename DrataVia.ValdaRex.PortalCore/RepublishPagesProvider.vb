' Republishes every published portal page as one of the Portal's setup actions. ExecuteSetup lists
' the pages and adds one ExecResult per outcome. Under forms authentication it first signs in
' through default.ashx with a cookie-keeping web client, so that one session serves every page
' request; each page is then published and fetched. Under Windows authentication it deletes each
' page's exported file instead. The migration members do nothing.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports DrataVia
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects

Public Class RepublishPagesProvider
    Inherits PortalConfigProvider

    ''' <summary>
    ''' A non-empty value lets GetProviderList include this provider, and GetProvider matches it
    ''' without regard to case.
    ''' </summary>
    Public Overrides ReadOnly Property ControlIdentifier As String
        Get
            Return "2E529DED-390E-4034-AF2D-05F5FDCBF73C"
        End Get
    End Property

    Public Overrides ReadOnly Property SetupButtonText As String
        Get
            Return "Republicar Páginas"
        End Get
    End Property

    ''' <summary>
    ''' GetProviderList sorts in ascending order, so 50 places this after providers that keep the
    ''' default priority of 1.
    ''' </summary>
    Public Overrides ReadOnly Property ControlPriority As Integer
        Get
            Return 50
        End Get
    End Property

    ''' <summary>
    ''' GetProviderList lists only enabled providers, and the base class default is False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Callers get Nothing here, not an empty list, so they must check for Nothing.
    ''' </summary>
    Public Overrides Function PrepareMigration(ByVal execParam As String) As List(Of String)
        Return Nothing
    End Function

    Public Overrides Function ExecuteMigration(ByVal execParam As String) As List(Of ExecResult)
        Return Nothing
    End Function

    Public Overrides Function ExecuteSetup(ByVal execParam As String) As List(Of ExecResult)
        Dim results As List(Of ExecResult) = New List(Of ExecResult)

        Try
            Dim pagesList = Management.PortalPage.List(Nothing, Nothing, 0)

            ' With no pages, the run returns a single error entry and no header.
            If pagesList Is Nothing OrElse pagesList.Count = 0 Then
                results.Add(New ExecResult() With {
                               .ExecMessage = "Nenhuma página encontrada para republicação!",
                               .IsError = True})
                Return results
            End If

            Dim currentUser As Objects.User

            Dim wcClient = New CookieAwareWebClient

            If Not Library.Settings.IsWindowsAuthentication Then

                ' For example, an execParam of "7" signs in as membership 7, while blank or
                ' non-numeric text keeps membership 1.
                Dim membershipId As Integer = 1
                ' Se foi informado o MemberShipId utiliza este, senão utiliza o padrão (1)
                If IsNumeric(execParam) Then membershipId = CInt(execParam)

                currentUser = UserManager.GetUser(CStr(membershipId), False)
                ' The same id selects both the user and the membership record, and the
                ' membership's stored password is decrypted into the login token.
                Dim currentMembership = DrataVia.DataMapper.DBContext.GetItem(Of Objects.Membership)(membershipId, Nothing, Nothing, CacheManagement.CacheType.Application)

                Dim startURL As String = "/default.ashx?&USERLOGIN=" &
                Encryption.EncQueryStr($"{currentUser.Login}|{Encryption.Decrypt(currentMembership.Password)}")

                If System.Web.HttpContext.Current.Request.Url.Port = 0 Then
                    startURL = System.Web.HttpContext.Current.Request.Url.Scheme & "://" & System.Web.HttpContext.Current.Request.Url.Host & startURL
                Else
                    startURL = System.Web.HttpContext.Current.Request.Url.Scheme & "://" & System.Web.HttpContext.Current.Request.Url.Host & ":" & System.Web.HttpContext.Current.Request.Url.Port & startURL
                End If

                ' This first request leaves the session cookies in wcClient, and the page requests
                ' below reuse them.
                Dim objStream As Stream = wcClient.OpenRead(startURL)

                Using sr = New StreamReader(objStream)
                    Dim pageHTML As String = sr.ReadToEnd()
                End Using

            End If

            results.Add(New ExecResult() With {
                            .ExecMessage = "Republicando páginas:",
                            .IsHeader = True})

            For Each page As ValueObjects.PortalPage In pagesList.Cast(Of ValueObjects.PortalPage)()
                ' Unpublished pages are skipped and add no entry.
                If page.Published Then
                    Try
                        If Not Library.Settings.IsWindowsAuthentication Then

                            Dim url As String = Management.PortalPage.GetURL(page.Id)
                            url = $"{url}?ACTION={Encryption.EncNumber(10)}"

                            ' Publishing starts before the page is fetched, and the fetch runs
                            ' inside the session opened above.
                            Publish.StartPublish(page.Id)
                            Dim objStream As Stream = wcClient.OpenRead(url)

                            Using sr = New StreamReader(objStream)
                                Dim pageHTML As String = sr.ReadToEnd()
                            End Using
                        Else
                            ' Under Windows authentication no HTTP request is made, and only the
                            ' exported file is removed.
                            Dim pageFile As String = Management.PortalPage.GetExportedPhysicalPath(page.Id)
                            If File.Exists(pageFile) Then File.Delete(pageFile)
                        End If

                        results.Add(New ExecResult() With {
                                .ExecMessage = $"Página {page.Title} / {page.Alias} publicada com sucesso!",
                                .IsError = False})
                    Catch ex As Exception
                        ' A failure on one page is recorded and logged, and the loop goes on to
                        ' the next page.
                        results.Add(New ExecResult() With {
                                .ExecMessage = $"Erro na republicação da página {page.Title} / {page.Alias}!",
                                .IsError = True})
                        Events.Raise(EventTypes.Error, "Pages.Republish", ex.ToString, EventCodes.General, Nothing)
                    End Try
                End If
            Next

        Catch ex As Exception
            ' Entries already added stay in the list, and this final error entry follows them.
            results.Add(New ExecResult() With {
                .ExecMessage = "Ocorreu um erro na tentativa de republicação de páginas !",
                .IsError = True})

            Events.Raise(EventTypes.SysError, "Pages.Republish", ex.ToString(), EventCodes.General, Nothing)
        End Try

        Return results
    End Function

    Public Class CookieAwareWebClient
        Inherits WebClient

        ''' <summary>
        ''' The same container serves every request made by this client, so cookies set by the login
        ''' carry over.
        ''' </summary>
        Private cc As CookieContainer = New CookieContainer()
        Private lastPage As String

        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest

            ' The callback is static, so setting it on each request affects all HTTPS connections
            ' in the process.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf SSLResult

            Dim request As WebRequest = MyBase.GetWebRequest(address)

            If TypeOf request Is HttpWebRequest Then

                Dim httpRequest As HttpWebRequest = DirectCast(request, HttpWebRequest)

                httpRequest.CookieContainer = cc
                httpRequest.AllowAutoRedirect = True
                ' Each request after the first sends the previous address as the Referer.
                If lastPage IsNot Nothing Then
                    httpRequest.Referer = lastPage
                End If

            End If

            lastPage = address.ToString()

            Return request

        End Function

        Private Function SSLResult(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
            ' The server certificate is accepted only when no policy errors are reported.
            Return sslPolicyErrors = SslPolicyErrors.None
        End Function

    End Class

End Class
