using System;
using System.Collections.Generic;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Security.Claims;
using System.Security.Principal;
using System.Text;
using System.Web;
using System.Web.Configuration;
using Microsoft.IdentityModel.Tokens;
using DrataVia.Objects.Interfaces;

namespace Lorvavex.AccessManagement
{
    public class APIAuthorization
    {
        public static class User
        {
            /// <summary>
            /// The handler writes standard claim types under short JWT names such as "nameid", and
            /// ReadToken does not map them back, so these properties look up the short names. A
            /// non-numeric id makes Convert.ToInt32 throw.
            /// </summary>
            public static int Id { get { return Convert.ToInt32(JWTToken.GetClaim("nameid")); } }
            public static string Username { get { return JWTToken.GetClaim("unique_name"); } }
            public static string Email { get { return JWTToken.GetClaim("email"); } }
            public static string Name { get { return JWTToken.GetClaim("given_name"); } }
            public static IEnumerable<Claim> Claims { get { return JWTToken.GetClaims(); } }
        }
    }

    public static class JWTToken
    {
        private static readonly string mySecret = WebConfigurationManager.AppSettings["JwtSigningSecret"];

        public static string GenerateToken(IUserInfo user, IEnumerable<IRole> roles)
        {
            if (user == null) return null;

            var symmetricKey = new SymmetricSecurityKey(Encoding.ASCII.GetBytes(mySecret));
            // The issuer is the request's scheme, host and port, so a token validates only on the
            // same authority that issued it.
            var issuer = Issuer();
            var tokenHandler = new JwtSecurityTokenHandler();
            // 6000 minutes is 100 hours of token lifetime.
            var minuteTimestamp = 6000;
            var tokenDescriptor = new SecurityTokenDescriptor
            {
                Subject = new ClaimsIdentity(new[] {
                    new Claim(ClaimTypes.NameIdentifier,user.Id.ToString()),
                    new Claim(ClaimTypes.Name, user.Login),
                    new Claim(ClaimTypes.Email,user.Email),
                    new Claim(ClaimTypes.GivenName,user.FullName)
                }),
                Expires = DateTime.UtcNow.AddMinutes(Convert.ToInt32(minuteTimestamp)),
                Issuer = issuer,
                SigningCredentials = new SigningCredentials(symmetricKey, SecurityAlgorithms.HmacSha256)
            };
            // Each role adds two claims: its name as a role claim and its id as a group SID claim.
            if (roles != null && roles.Any())
                foreach (var role in roles)
                {
                    tokenDescriptor.Subject.AddClaim(new Claim(ClaimTypes.Role, role.Name));
                    tokenDescriptor.Subject.AddClaim(new Claim("http://schemas.microsoft.com/ws/2008/06/identity/claims/groupsid", role.Id.ToString()));
                }
            var stoken = tokenHandler.CreateToken(tokenDescriptor);
            var token = tokenHandler.WriteToken(stoken);
            return token;
        }

        public static bool ValidateCurrentToken(string token)
        {
            // The key must be built the same way as in GenerateToken, or no signature will match.
            var symmetricKey = new SymmetricSecurityKey(Encoding.ASCII.GetBytes(mySecret));
            var issuer = Issuer();
            var tokenHandler = new JwtSecurityTokenHandler();
            try
            {
                // Lifetime is checked by the library's default settings, so an expired token fails
                // here. The audience is not checked.
                tokenHandler.ValidateToken(token, new TokenValidationParameters
                {
                    ValidateIssuerSigningKey = true,
                    ValidateIssuer = true,
                    ValidateAudience = false,
                    ValidIssuer = issuer,
                    IssuerSigningKey = symmetricKey
                }, out var validatedToken);
            }
            catch
            {
                // Any failure, including a malformed token, reports false and is never rethrown.
                return false;
            }
            return true;
        }

        /// <summary>
        /// The same as GenerateToken, but the current request user must be authenticated
        /// </summary>
        public static string GetAPIToken(IUserInfo user, IEnumerable<IRole> roles)
        {
            // This needs a live HttpContext, so it cannot be called outside a request.
            var currentUser = HttpContext.Current.User;
            if (currentUser == null || !currentUser.Identity.IsAuthenticated)
            {
                throw new InvalidOperationException("to use this, user must the autheticated on Lorvavex website");
            }

            return GenerateToken(user, roles);
        }

        #region Claims

        /// <summary>
        /// Get Claims from token
        /// </summary>
        /// <param name="token">The token in JWT format</param>
        private static IEnumerable<Claim> GetClaims(string token)
        {
            ValidateToken(token);
            if (!ValidateCurrentToken(token))
            {
                throw new UnauthorizedAccessException();
            }
            var securityToken = new JwtSecurityTokenHandler().ReadToken(token) as JwtSecurityToken;
            var claims = securityToken?.Claims;
            return claims;
        }

        /// <summary>
        /// Gets Claim from Request Token
        /// </summary>
        /// <param name="token">Token</param>
        /// <param name="claimType">Type of the claim</param>
        /// <returns>Value of the claim</returns>
        public static string GetClaim(string token, string claimType)
        {
            ValidateToken(token);
            // First throws InvalidOperationException when the token has no claim of that type.
            return GetClaims(token).First(claim => claim.Type == claimType).Value;
        }

        internal static string GetClaim(string claimType)
        {
            return GetClaim(GetTokenFromRequest(), claimType);
        }

        internal static IEnumerable<Claim> GetClaims()
        {
            return GetClaims(GetTokenFromRequest());
        }

        #endregion

        #region Common

        private static string GetTokenFromRequest()
        {
            var token = HttpContext.Current.Request.Headers["Authorization"];
            ValidateToken(token);
            // Every "Bearer " substring is removed, and a header without the prefix is used as it
            // stands.
            return token.Replace("Bearer ", "");
        }

        private static void ValidateToken(string token)
        {
            if (string.IsNullOrEmpty(token))
            {
                throw new UnauthorizedAccessException();
            }
        }

        #endregion
        #region private
        private static string Issuer()
        {
            return HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority);
        }
        #endregion

        public static string GetToken()
        {
            // The raw header value is returned with any "Bearer " prefix still in it.
            return HttpContext.Current.Request.Headers["Authorization"];
        }
    }
}
