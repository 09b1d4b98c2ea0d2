/*
 * Issues JWT tokens to callers already authenticated by the filter attributes, and offers a
 * token-only probe endpoint. Login reads the current user from UserInfoManager and builds its
 * token with JWTToken.GenerateToken. The two token endpoints share GetInternalToken, which reads
 * the HttpContext principal, looks up the user by name through UserManager and builds the token
 * with JWTToken.GetAPIToken. Both paths fetch roles by the user id converted to a string.
 */
using AttributeRouting.Web.Http;
using System.Web.Http;
using System.Net.Http;
using System.Net;
using Lorvavex.APIs.Models;
using DrataVia.AccessManagement.AdvancedManagement;
using static DrataVia.AccessManagement.RoleManager;
using DrataVia.Objects;
using Lorvavex.Workflow.Rules.Domain;
using DrataVia.AccessManagement;
using System.Web;
using System;

namespace Lorvavex.APIs.Controllers
{
    public class LoginController: BaseApiController
    {
        [ApiAuthenticationFilter(ApiAuthenticationType.Basic | ApiAuthenticationType.Web)]
        [AcceptVerbs("Post")]
        [POST("login")]       
        public HttpResponseMessage Login()
        {
            var userLogged = UserInfoManager.CurrentUser;
            // An Id of 0 is treated the same as no user and falls through to the 401 reply.
            if (userLogged != null && userLogged.Id != 0)
            {
                var user = UserInfoManager.GetUser(userLogged.Id);
                var roles = RoleManagement.ListUserRoles(userLogged.Id.ToString());

                var token = AccessManagement.JWTToken.GenerateToken(user, roles);

                return ResponseMessage(HttpStatusCode.OK, new TokenResponse(token));
            }

            return ResponseMessage(HttpStatusCode.Unauthorized, new { message = "not authenticated" });
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("login")]
        public HttpResponseMessage LoginTest()
        {
            // Returns 200 with no body, because reaching this point means the token filter
            // accepted the request.
            return ResponseMessage(HttpStatusCode.OK);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Web)]
        [AcceptVerbs("Get")]
        [GET("CA834727-8779-40C8-827B-717FDB87D652")]
        public HttpResponseMessage GetToken()
        {
            // Returns the same token as GetTokenWithBasicAuth, but as a text reply rather than
            // through ResponseMessage.
            return TextResponseMessage(HttpStatusCode.OK, GetInternalToken());
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Basic)]
        [AcceptVerbs("Get")]
        [GET("90547AE2-C737-4188-AE02-7D2DF90CBE0B")]
        public HttpResponseMessage GetTokenWithBasicAuth()
        {
            return ResponseMessage(HttpStatusCode.OK,GetInternalToken());
        }

        private string GetInternalToken() {

            var httpContext = HttpContext.Current;

            var principal = httpContext.User;

            // The check covers only a null principal, and the identity's name is passed to
            // UserManager as is.
            if(principal == null)
            {
                throw new InvalidOperationException("to use this, user must the autheticated on Lorvavex website");
            }

            var user = UserManager.GetUser(principal.Identity.Name);
            var roles = RoleManagement.ListUserRoles(user.Id.ToString());

            return AccessManagement.JWTToken.GetAPIToken(user, roles);
        }

    }

}
