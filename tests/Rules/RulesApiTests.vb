' Tests the Web API's authentication and routing. A user created with a known password passes the
' Basic filter, and the login action answers with a three-part JWT. The Token filter then admits
' that token and refuses a tampered one, Basic credentials, or no credentials. ActionContext and
' Basic build a request by hand so a filter's OnAuthorization can run directly, while Api and
' SiteToken send real HTTP requests to the port SiteHost.Current.Listen returns, so the
' rule-repository tests go through the whole pipeline. Each filter phase starts with NewRequest
' before HttpContext.Current.User is checked.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Dispatcher
Imports System.Web.Http.Routing
Imports Lorvavex.APIs
Imports Lorvavex.APIs.Controllers
Imports Lorvavex.APIs.Models
Imports Xunit

Namespace Rules

    ''' <summary>
    ''' The API (Lorvavex.APIs): api/login answers a user who passes the Basic filter with a JWT, and the
    ''' Token filter then lets that token in (ApiAuthenticationFilter, DrataVia.Api), refusing anything else;
    ''' AttributeRoutingHttpConfig.Start maps the controllers' routes.
    ''' </summary>
    Public Class RulesApiTests
        Inherits UsersTest

        ''' <summary>
        ''' Builds the smallest context OnAuthorization needs: a POST to api/login that carries its
        ''' own HttpConfiguration, which Web API requires before a response can be created from the
        ''' request. An Authorization header is added only when scheme is given, so passing Nothing
        ''' gives a request with no credentials at all.
        ''' </summary>
        Private Shared Function ActionContext(scheme As String, parameter As String) As HttpActionContext
            Dim request As New HttpRequestMessage(HttpMethod.Post, "http://localhost/api/login")
            request.SetConfiguration(New HttpConfiguration())
            If scheme IsNot Nothing Then request.Headers.Authorization = New AuthenticationHeaderValue(scheme, parameter)
            Return New HttpActionContext With {.ControllerContext = New HttpControllerContext With {.Request = request}}
        End Function

        ''' <summary>
        ''' Encodes credentials as HTTP Basic does: login and password joined by a colon, turned
        ''' into UTF-8 bytes, then Base64. For example, a login apiX with Secret#123 is sent as the
        ''' Base64 of apiX:Secret#123.
        ''' </summary>
        Private Shared Function Basic(login As String, password As String) As HttpActionContext
            Return ActionContext("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(login & ":" & password)))
        End Function

        ''' <summary>
        ''' A Nothing context.Response after OnAuthorization is how a filter admits a request, since
        ''' a refusal sets a 401 response on the context; every check below relies on that.
        ''' </summary>
        <Fact>
        Public Sub Login_WithBasicCredentialsGivesATokenThatTheFilterLetsIn()
            Dim login As String = NewLogin("api")
            CreateUser(login, "Secret#123")

            NewRequest()
            Dim context = Basic(login, "Secret#123")
            ' The two flags are combined with Or, so one filter accepts either kind; Call is
            ' needed because a VB statement cannot begin with New.
            Call New ApiAuthenticationFilterAttribute(ApiAuthenticationType.Basic Or ApiAuthenticationType.Web).OnAuthorization(context)
            Assert.Null(context.Response)
            Dim response = New LoginController With {.Request = context.Request}.Login()
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            ' The content is an ObjectContent, so the token is read from the TokenResponse value
            ' itself rather than parsed from JSON text.
            Dim token As String = DirectCast(DirectCast(response.Content, ObjectContent).Value, TokenResponse).Token
            ' A compact JWT is a header, a payload and a signature joined by dots, which gives
            ' exactly three segments.
            Assert.Equal(3, token.Split("."c).Length)

            ' The token alone, in a later request, stands for the user.
            NewRequest()
            Dim tokenFilter As New ApiAuthenticationFilterAttribute(ApiAuthenticationType.Token)
            context = ActionContext("Bearer", token)
            tokenFilter.OnAuthorization(context)
            Assert.Null(context.Response)
            ' Admission sets the current context's user to the token's subject, which must be the
            ' login created above.
            Assert.Equal(login, HttpContext.Current.User.Identity.Name)

            NewRequest()
            ' The last four characters lie in the signature segment, so the header and payload
            ' still decode but the signature no longer matches and the filter must answer 401.
            context = ActionContext("Bearer", token.Substring(0, token.Length - 4) & "AAAA")
            tokenFilter.OnAuthorization(context)
            Assert.Equal(HttpStatusCode.Unauthorized, context.Response.StatusCode)
            ' The negated AndAlso makes the check hold both when no user is set and when the user
            ' is an anonymous one.
            Assert.False(HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity.IsAuthenticated)
        End Sub

        ''' <summary>
        ''' Cross-check between two authentication stacks: a token from NammaAuthController's Token
        ''' action, issued after the other filter admits the Basic credentials, must be accepted by
        ''' this API's Token filter and resolve to the same login.
        ''' </summary>
        <Fact>
        Public Sub Auth_GivesTheUserATokenThatTheFilterLetsIn()
            Dim login As String = NewLogin("aut")
            CreateUser(login, "Secret#123")

            NewRequest()
            Dim context = Basic(login, "Secret#123")
            Call New DrataVia.Api.ApiAuthenticationFilterAttribute(DrataVia.Api.ApiAuthenticationType.Web Or DrataVia.Api.ApiAuthenticationType.Basic).OnAuthorization(context)
            Assert.Null(context.Response)
            ' answer is typed Object, so the next line reads Content.token by late binding; the
            ' member is lowercase token there, unlike TokenResponse.Token above.
            Dim answer As Object = New DrataVia.Api.NammaAuthController With {.Request = context.Request}.Token()
            Dim token As String = answer.Content.token

            NewRequest()
            context = ActionContext("Bearer", token)
            Call New ApiAuthenticationFilterAttribute(ApiAuthenticationType.Token).OnAuthorization(context)
            Assert.Null(context.Response)
            Assert.Equal(login, HttpContext.Current.User.Identity.Name)
        End Sub

        ''' <summary>
        ''' One Basic/Web filter serves two of the refusals; each refusal is read from the 401
        ''' response the filter puts on the context.
        ''' </summary>
        <Fact>
        Public Sub Login_RefusesWrongOrMissingCredentials()
            Dim login As String = NewLogin("apx")
            CreateUser(login, "Secret#123")
            Dim loginFilter As New ApiAuthenticationFilterAttribute(ApiAuthenticationType.Basic Or ApiAuthenticationType.Web)

            NewRequest()
            Dim context = Basic(login, "wrong")
            loginFilter.OnAuthorization(context)
            Assert.Equal(HttpStatusCode.Unauthorized, context.Response.StatusCode)
            ' A Basic refusal carries exactly one WWW-Authenticate challenge, with the Basic
            ' scheme, so a client can prompt for credentials again.
            Assert.Equal("Basic", context.Response.Headers.WwwAuthenticate.Single().Scheme)

            ' Basic credentials are no token, and no credentials at all let nobody in.
            NewRequest()
            context = Basic(login, "Secret#123")
            ' The password is correct here, yet a filter that accepts only tokens does not take
            ' the Basic scheme.
            Call New ApiAuthenticationFilterAttribute(ApiAuthenticationType.Token).OnAuthorization(context)
            Assert.Equal(HttpStatusCode.Unauthorized, context.Response.StatusCode)
            NewRequest()
            context = ActionContext(Nothing, Nothing)
            loginFilter.OnAuthorization(context)
            Assert.Equal(HttpStatusCode.Unauthorized, context.Response.StatusCode)

            ' Reached without a user, the login action itself answers 401.
            Assert.Equal(HttpStatusCode.Unauthorized, New LoginController With {.Request = context.Request}.Login().StatusCode)
        End Sub

        ''' <summary>
        ''' A call of the site's Web API over HTTP, through the site's whole pipeline (SiteHost.Listen), as a client sends
        ''' it: with Basic credentials, or the token they give (api/login) as "Bearer"; a body goes as JSON.
        ''' </summary>
        Friend Shared Function Api(method As HttpMethod, path As String, auth As AuthenticationHeaderValue, Optional body As Object = Nothing) As HttpResponseMessage
            Dim request As New HttpRequestMessage(method, "http://127.0.0.1:" & SiteHost.Current.Listen() & "/api/" & path)
            request.Headers.Authorization = auth
            ' Only a non-null body adds content, serialized with Json.NET as UTF-8
            ' application/json, so GET and DELETE calls send none.
            If body IsNot Nothing Then request.Content = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json")
            Using client As New HttpClient()
                ' SendAsync with the default completion option buffers the body, so callers can
                ' still read Content after the client is disposed; .Result blocks until the
                ' response arrives.
                Return client.SendAsync(request).Result
            End Using
        End Function

        ''' <summary>The token api/login gives a new user of the site, to send as "Bearer".</summary>
        Friend Shared Function SiteToken() As AuthenticationHeaderValue
            Dim login As String = NewLogin("rul")
            CreateUser(login, "Secret#123")
            ' Logs in through the real api/login endpoint, so the password must match the one
            ' given to CreateUser just above.
            Dim answer = Api(HttpMethod.Post, "login", New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(login & ":Secret#123"))))
            Dim text As String = answer.Content.ReadAsStringAsync().Result
            ' The response text serves as the assertion message, so a failed login shows the
            ' server's answer.
            Assert.True(answer.StatusCode = HttpStatusCode.OK, text)
            ' The token property is accepted under either casing, Token or token; if neither is
            ' present, ?. yields Nothing and the Bearer header carries no parameter.
            Return New AuthenticationHeaderValue("Bearer", If(Newtonsoft.Json.Linq.JObject.Parse(text)("Token"), Newtonsoft.Json.Linq.JObject.Parse(text)("token"))?.ToString())
        End Function

        ''' <summary>
        ''' The POST body sends the plain AreaId, while the GET query sends it through EncNumber, so
        ''' both forms of the id must name the same area for the list to contain the new repository.
        ''' </summary>
        <Fact>
        Public Sub RuleRepositoryMadeThroughTheApiIsListedForItsArea()
            Dim area = NewArea("Regras")
            ' Leaving the Using ends the grant, so every call that needs the licence stays inside
            ' the block.
            Using Licence.Grant(Lorvavex.Workflow.Rules.Engine.PolicyModule.ModuleIdentifier)
                Dim token = SiteToken()
                Dim name As String = NewLogin("Credito")
                ' the rules screen's save (POST api/rulerepository)
                Dim made = Api(HttpMethod.Post, "rulerepository", token, New With {.AreaId = area.Id, .Name = name,
                    .Parameters = {New With {.Name = "age", .DefaultValue = 18, .Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Integer}}})
                ' The save must answer 201 Created; the body text is the failure message.
                Assert.True(made.StatusCode = HttpStatusCode.Created, made.Content.ReadAsStringAsync().Result)

                ' The EncNumber result is URL-encoded because it is placed into a query string as
                ' is.
                Dim list = Api(HttpMethod.Get, "rulerepository?areaid=" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(area.Id)), token)
                Dim text As String = list.Content.ReadAsStringAsync().Result
                Assert.True(list.StatusCode = HttpStatusCode.OK, text)
                Assert.Contains(name, text)
            End Using
        End Sub

        ''' <summary>
        ''' Rules get ids 1, 2 and 3, and then rule 1 is deleted. The count left plus one would be
        ''' 3, which rule 3 still holds, so the next rule must get 4, above every id still in use.
        ''' </summary>
        <Fact>
        Public Sub RuleAddedAfterADeleteTakesAnIdNoOtherRuleHolds()
            Dim area = NewArea("Regras")
            Using Licence.Grant(Lorvavex.Workflow.Rules.Engine.PolicyModule.ModuleIdentifier)
                Dim token = SiteToken()
                Dim made = Api(HttpMethod.Post, "rulerepository", token, New With {.AreaId = area.Id, .Name = NewLogin("Credito"),
                    .Parameters = {New With {.Name = "age", .DefaultValue = 18, .Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Integer}}})
                ' The rules path is built from the repository Id read from the creation response
                ' and encoded like the area id; Field also asserts that the POST succeeded.
                Dim rules As String = "rulerepository/" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(CInt(Field(made, "Id")))) & "/rule"
                ' One body is reused for every post: a single part, age >= 18.
                Dim adult = New With {.Content = {New With {.Order = 1, .OperatorAlias = ">=", .Variable = "{age}", .Param1 = "18"}}}
                ' The three posts are taken to receive ids 1, 2 and 3, which the delete of
                ' EncNumber(1) and the final list depend on.
                For i As Integer = 1 To 3
                    Api(HttpMethod.Post, rules, token, adult)
                Next
                ' the rules screen's delete of the first rule, then a new rule
                Assert.Equal(HttpStatusCode.NoContent, Api(HttpMethod.Delete, rules & "/" & HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(1)), token).StatusCode)
                ' 4, not the freed 1 and not a count-based 3.
                Assert.Equal(4, CInt(Field(Api(HttpMethod.Post, rules, token, adult), "Id")))

                ' Appending "s" gives the .../rules list route, separate from the single-rule one.
                Dim list As String = Api(HttpMethod.Get, rules & "s", token).Content.ReadAsStringAsync().Result
                ' Ids are read case-insensitively, so Id or id both work; Assert.Equal compares
                ' sequences in order, so the list must come back as 2, 3, 4.
                Assert.Equal({2, 3, 4}, Newtonsoft.Json.Linq.JArray.Parse(list).Select(Function(r) CInt(DirectCast(r, Newtonsoft.Json.Linq.JObject).GetValue("Id", StringComparison.OrdinalIgnoreCase))))
            End Using
        End Sub

        ''' <summary>
        ''' Parses the response as one JSON object and returns a property by case-insensitive name,
        ''' after asserting success with the body as the message, so a failed call stops with the
        ''' server's text rather than a parse error.
        ''' </summary>
        Private Shared Function Field(answer As HttpResponseMessage, name As String) As Newtonsoft.Json.Linq.JToken
            Dim text As String = answer.Content.ReadAsStringAsync().Result
            Assert.True(answer.IsSuccessStatusCode, text)
            Return Newtonsoft.Json.Linq.JObject.Parse(text).GetValue(name, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Start must register attribute routes for Web API under api/, including templates with
        ''' parameters, and also make api/login resolvable through the System.Web RouteTable.
        ''' </summary>
        <Fact>
        Public Sub Start_MapsTheControllersRoutesUnderApi()
            ' In the site the host lists the bin assemblies; here those of the test's domain, with
            ' SELVILOR.License among them, whose health-monitoring events Mono can't load.
            GlobalConfiguration.Configuration.Services.Replace(GetType(IAssembliesResolver), New DefaultAssembliesResolver())
            ' The GetType reference loads that assembly into the test domain, so it is among those
            ' the resolver lists when Start scans.
            Dim licenseAssembly = GetType(SELVILOR.License.Manager).Assembly
            AttributeRoutingHttpConfig.Start()

            ' Attribute routes sit in the route collection as entries that are themselves
            ' sequences of IHttpRoute, so only such entries are flattened to collect every
            ' template.
            Dim templates = GlobalConfiguration.Configuration.Routes.Where(Function(r) TypeOf r Is IEnumerable(Of IHttpRoute)).SelectMany(Function(r) DirectCast(r, IEnumerable(Of IHttpRoute))).Select(Function(r) r.RouteTemplate).ToList()
            Assert.Contains("api/login", templates)
            Assert.Contains("api/rulerepository/{repositoryid}/publish", templates)
            Assert.Contains("api/policyrepository/{id}/export", templates)
            Dim request As New HttpContextWrapper(New HttpContext(New HttpRequest("", "http://localhost/api/login", ""), New HttpResponse(New IO.StringWriter())))
            Assert.NotNull(Routing.RouteTable.Routes.GetRouteData(request))
        End Sub

    End Class

End Namespace
