Imports System.Web
Imports System.Web.Security

Namespace Configuration

    ''' <summary>
    ''' Authentication steps of each request (Global_asax Application_AuthenticateRequest and
    ''' Session_Start).
    ''' </summary>
    Public Class PageAuthentication

        ''' <summary>
        ''' Validates the forms cookie against the whitelist (session hijacking, multiple login,
        ''' external validation), as Security.Authentication.SetAuthCookie prepared it.
        ''' </summary>
        Public Shared Sub Authenticate()
            If HttpContext.Current.Request.IsAuthenticated Then
                Security.Authentication.CheckWhiteList()
            End If
        End Sub

        ''' <summary>
        ''' A new session of a signed-in user: the forms cookie is issued again, so its whitelist
        ''' info names the new session.
        ''' </summary>
        Public Shared Sub UpdateAuthentication()
            Dim identity As FormsIdentity = TryCast(HttpContext.Current.User?.Identity, FormsIdentity)
            If identity IsNot Nothing AndAlso identity.IsAuthenticated Then
                Security.Authentication.SetAuthCookie(identity.Name, identity.Ticket.IsPersistent)
            End If
        End Sub

    End Class

End Namespace
