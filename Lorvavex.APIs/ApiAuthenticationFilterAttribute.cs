using System;

namespace Lorvavex.APIs
{
    /// <summary>
    /// The API filter of DrataVia.Api (Web, Basic, or Token = the JWT that api/login gives) under
    /// the name and enum the API controllers use.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public class ApiAuthenticationFilterAttribute : DrataVia.Api.ApiAuthenticationFilterAttribute
    {
        public ApiAuthenticationFilterAttribute(ApiAuthenticationType authenticationType)
            : base((DrataVia.Api.ApiAuthenticationType)(int)authenticationType)
        {
        }
    }
}
