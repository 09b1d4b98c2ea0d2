' Reads application settings and per-request values for a web application. Settings come from
' appSettings through GetSetting, whose typed overload converts the text and falls back to the
' caller's default. The legacy string overload and IsWindowsAuthentication cache their results in
' HttpContext Application state, so the first value read stays for the life of the application.
' CurrentBrowser, CurrentCulture and CurrentOwner use HttpContext.Current without a null check and
' need an active request. BaseAppUrl, AppPath and IsWindowsAuthentication also work outside a
' request.
Imports System.Configuration
Imports System.Globalization
Imports System.Web
Imports System.Web.Configuration

Partial Public Class Settings

    ''' <summary>
    ''' Obtém a aplicação atual no BrowserType
    ''' </summary>
    Public Enum BrowserType As Byte
        Other = 0
        IE = 1
        Firefox = 2
        Opera = 3
        Netscape = 4
        IE5 = 5
        iOS = 6
    End Enum

    ''' <summary>
    ''' Obtém o navegador que está sendo utilizado para chamar a página.
    ''' </summary>
    ''' <returns>Retorna um tipo de navegador: (Byte), sendo  { IE5, IE, Firefox, Opera, Netscape, iOS, Other }</returns>
    Public Shared Function CurrentBrowser() As BrowserType

        If HttpContext.Current.Request.UserAgent Is Nothing Then Return BrowserType.Other

        ' The tests run in order and the first match wins, so IE5 must stay ahead of the plain IE
        ' branch. An agent with "msie" and Browser.Version "6.0" gives 6 >= 5 and returns IE5, so
        ' only IE below major version 5 reaches IE.
        If HttpContext.Current.Request.UserAgent.ToLower.Contains("msie") AndAlso _
            Not HttpContext.Current.Request.UserAgent.ToLower.Contains("opera") AndAlso _
            CInt(HttpContext.Current.Request.Browser.Version.Split("."c)(0)) >= 5 Then

            Return BrowserType.IE5

        ElseIf HttpContext.Current.Request.UserAgent.ToLower.Contains("msie") AndAlso _
            Not HttpContext.Current.Request.UserAgent.ToLower.Contains("opera") Then

            Return BrowserType.IE

        ElseIf HttpContext.Current.Request.UserAgent.ToLower.Contains("msie") AndAlso _
            HttpContext.Current.Request.UserAgent.ToLower.Contains("opera") AndAlso _
            CInt(HttpContext.Current.Request.Browser.Version.Split("."c)(0)) >= 7 Then

            Return BrowserType.Opera

        ElseIf HttpContext.Current.Request.UserAgent.ToLower.Contains("firefox") Then

            Return BrowserType.Firefox

        ElseIf HttpContext.Current.Request.UserAgent.ToLower.Contains("netscape") AndAlso _
            CInt(HttpContext.Current.Request.Browser.Version.Split("."c)(0)) >= 5 Then

            Return BrowserType.Netscape

        ElseIf HttpContext.Current.Request.UserAgent.ToLower.Contains("ipad") OrElse _
            HttpContext.Current.Request.UserAgent.ToLower.Contains("ipod") OrElse _
            HttpContext.Current.Request.UserAgent.ToLower.Contains("iphone") Then

            Return BrowserType.iOS

        Else
            Return BrowserType.Other
        End If

    End Function


    Public Shared ReadOnly Property BaseAppUrl() As String
        Get
            Dim url As String = [String].Empty
            If HttpContext.Current IsNot Nothing Then
                url = [String].Format("{0}://{1}{2}", HttpContext.Current.Request.Url.Scheme,
                           HttpContext.Current.Request.Url.Authority, HttpContext.Current.Request.ApplicationPath)
            Else
                ' Outside a request the configured site URL is returned as stored, without the
                ' trailing slash added below.
                Return GetSetting(Of String)("WFFramework.SiteURL", String.Empty)
            End If

            If Not url.EndsWith("/") Then url += "/"

            Return url
        End Get
    End Property

    Public Shared ReadOnly Property AppPath() As String
        Get
            Dim ret As String = String.Empty
            If HttpContext.Current IsNot Nothing Then ret = HttpContext.Current.Request.ApplicationPath
            ' A root application reports "/". Turning it into an empty string lets callers write
            ' AppPath & "/page" without a double slash, while "/app" is kept as is.
            If ret = "/" Then ret = String.Empty
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Obtém o valor de uma chave do web.config ou similar.]
    ''' </summary>
    ''' <param name="key">Nome da chave do appSetting do "web.config".</param>
    ''' <param name="DefaultValue">The default value to be returned, if the key was not defined.</param>
    ''' <returns>String with the value of the key. If the key was not found, returns the Default Value value.</returns>
    <Obsolete("Utilize o overload tipado deste método. { GetSetting(Of T)... }")>
    Public Shared Function GetSetting(key As String, DefaultValue As String) As String
        ' Pega da Memória, se existir
        If HttpContext.Current IsNot Nothing AndAlso _
            HttpContext.Current.Application.Item(key) IsNot Nothing Then

            ' Application state is read first. Once a key is cached, later appSettings changes and
            ' different DefaultValue arguments are ignored until the application restarts, and a
            ' missing key caches the first caller's default.
            Return CStr(HttpContext.Current.Application.Item(key))
        End If

        ' Define o Valor padrão
        Dim ret As String = ConfigurationManager.AppSettings(key)
        If System.String.IsNullOrEmpty(ret) Then ret = DefaultValue

        ' Guarda na memória
        If HttpContext.Current IsNot Nothing AndAlso _
            HttpContext.Current.Application.Item(key) Is Nothing Then

            HttpContext.Current.Application.Item(key) = ret
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Unlike the string overload, nothing is cached and each call reads appSettings again. A
    ''' missing key, or a value that fails conversion such as "abc" for Integer, gives defaultValue,
    ''' while "true" for Boolean gives True. Parsing uses the invariant culture, and Nullable
    ''' targets are converted as their underlying type.
    ''' </summary>
    Public Shared Function GetSetting(Of T)(key As String, Optional defaultValue As T = Nothing) As T
        ' Define o Valor padrão
        Dim ret As T = defaultValue

        Try
            Dim configValue As Object = ConfigurationManager.AppSettings.Item(key)
            If configValue IsNot Nothing Then
                Dim t1 = GetType(T)
                If t1.IsGenericType AndAlso t1.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                    t1 = Nullable.GetUnderlyingType(t1)
                End If

                ' TimeSpan is not convertible through Convert.ChangeType, so GetTimespan parses it
                ' instead.
                If t1 Is GetType(TimeSpan) Then
                    Return CType(GetTimespan(configValue, defaultValue), T)
                End If

                ret = DirectCast(Convert.ChangeType(configValue, t1, CultureInfo.InvariantCulture), T)
            End If
        Catch ex As Exception
            ret = defaultValue
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Accepts a whole number of minutes or hours:minutes with optional seconds. "90" gives 1 hour
    ''' 30 minutes, "2:15" gives 2 hours 15 minutes and "1:00:30" adds 30 seconds; anything else
    ''' returns defaultValue.
    ''' </summary>
    Private Shared Function GetTimespan(basevalue As Object, defaultValue As Object) As Object
        If basevalue Is Nothing Then Return defaultValue
        Dim value As String = CStr(basevalue)

        If IsNumeric(value) Then
            Return New TimeSpan(0, CInt(value), 0)
        ElseIf value.Contains(":") Then
            Dim timeStruct() As String = value.Split(":"c)
            Dim hours As Integer = 0
            Dim minutes As Integer = 0
            Dim seconds As Integer = 0

            ' A colon guarantees at least two parts from Split, so timeStruct(1) always exists. A
            ' non-numeric part, as in "1:xx", counts as zero.
            If IsNumeric(timeStruct(0)) Then hours = CInt(timeStruct(0))
            If IsNumeric(timeStruct(1)) Then minutes = CInt(timeStruct(1))
            If UBound(timeStruct) > 1 AndAlso IsNumeric(timeStruct(2)) Then seconds = CInt(timeStruct(2))

            Return New TimeSpan(hours, minutes, seconds)
        Else
            Return defaultValue
        End If
    End Function

    Public Shared ReadOnly Property IsWindowsAuthentication() As Boolean
        Get
            If System.Web.HttpContext.Current Is Nothing Then
                Return GetSetting(Of Boolean)("WFFramework.Security.Authentication.Windows", False)
            End If

            ' Inside a request the answer is worked out once and stored under AuthModeWin in
            ' Application state for every later request.
            If System.Web.HttpContext.Current.Application("AuthModeWin") Is Nothing Then

                Dim AuthMode As String = GetSetting(Of String)("WFFramework.Security.Authentication.Windows", String.Empty)

                ' An explicit setting wins over the web.config authentication mode. Its text must
                ' be accepted by Convert.ToBoolean, such as True or false, or the call throws.
                If Not String.IsNullOrWhiteSpace(AuthMode) Then
                    System.Web.HttpContext.Current.Application.Add("AuthModeWin", Convert.ToBoolean(AuthMode))
                Else
                    Dim objSecurity As AuthenticationSection = CType(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/authentication"), AuthenticationSection)
                    If objSecurity.Mode = System.Web.Configuration.AuthenticationMode.Windows Then
                        System.Web.HttpContext.Current.Application.Add("AuthModeWin", True)
                    Else
                        System.Web.HttpContext.Current.Application.Add("AuthModeWin", False)
                    End If
                End If
            End If

            Return CBool(System.Web.HttpContext.Current.Application("AuthModeWin"))
        End Get
    End Property
    Public Shared ReadOnly Property CurrentCulture As String
        Get
            ' A Culture value in the request overrides configuration. HttpRequest's indexer looks
            ' for it in the query string, form, cookies and server variables.
            If Not String.IsNullOrEmpty(HttpContext.Current.Request("Culture")) Then
                Return HttpContext.Current.Request("Culture")
            End If

            Dim configCulture As GlobalizationSection = CType(System.Configuration.ConfigurationManager.GetSection("system.web/globalization"), GlobalizationSection)

            Dim defaultCulture As String = ""
            ' The configured culture is used unless it is blank or "auto". In that case the
            ' current thread's UI culture name is returned instead, for example "pt-BR".
            If Not String.IsNullOrWhiteSpace(configCulture.Culture) AndAlso
                configCulture.Culture <> "auto" Then

                defaultCulture = configCulture.Culture
            Else
                defaultCulture = Threading.Thread.CurrentThread.CurrentUICulture.Name
            End If

            Return defaultCulture
        End Get
    End Property

    Public Shared ReadOnly Property EncapsulateOwner As Boolean
        Get
            Return GetSetting(Of Boolean)("WFFramework.Security.EncapsulateOwner", False)
        End Get
    End Property

    Public Shared Property CurrentOwner As Integer
        Get
            ' The owner is kept in HttpContext.Items, so it lasts only for the current request and
            ' reads as 0 until set.
            If HttpContext.Current.Items("CurrentOwner") Is Nothing Then
                Return 0
            Else
                Return CInt(HttpContext.Current.Items("CurrentOwner"))
            End If
        End Get
        Set(value As Integer)
            If HttpContext.Current.Items("CurrentOwner") Is Nothing Then
                HttpContext.Current.Items.Add("CurrentOwner", value)
            Else
                HttpContext.Current.Items("CurrentOwner") = value
            End If
        End Set
    End Property


End Class
