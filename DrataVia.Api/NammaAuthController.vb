Imports System.Web
Imports System.Web.Http
Imports DrataVia.AccessManagement

''' <summary>
''' api/auth (GET, the route ZallavanAppLoader maps): the JWT of the user who asks, signed in on the site or
''' by Basic credentials, for the pages' scripts to call the API with "Authorization: Bearer ...".
''' </summary>
<ApiAuthenticationFilter(ApiAuthenticationType.Web Or ApiAuthenticationType.Basic)>
Public Class NammaAuthController
    Inherits ApiController

    <HttpGet>
    Public Function Token() As IHttpActionResult
        Dim user = UserManager.GetUser(HttpContext.Current.User.Identity.Name, True)
        Dim roles = RoleManager.RoleManagement.ListUserRoles(user.Id.ToString())
        Return Ok(New With {.token = Lorvavex.AccessManagement.JWTToken.GetAPIToken(user, roles)})
    End Function

End Class
