// Stand-in for AttributeRouting.WebApi's route registration, which no package registry here
// serves. It maps the [GET]/[POST]/[PUT]/[DELETE] attributes of every ApiController that Web API
// finds (its controller type resolver; under ASP.NET, the assemblies in bin) to Web API 2
// attribute routes, with an optional prefix put before every template. For a Start() such as
// Lorvavex.APIs.AttributeRoutingHttpConfig.Start():
//     GlobalConfiguration.Configuration.MapHttpAttributeRoutes("api")
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Routing;

namespace AttributeRouting.Web.Http
{
    public static class AttributeRoutingExtensions
    {
        /// <summary>
        /// Maps the route attributes to routes of this configuration, each template behind
        /// routePrefix (none when empty). The configuration is initialized at once, so the
        /// routes join the route table here; under ASP.NET they are added after the routes
        /// already in RouteTable.Routes and before those added later, so call it before the MVC
        /// routes are registered.
        /// </summary>
        public static void MapHttpAttributeRoutes(this HttpConfiguration configuration, string routePrefix)
        {
            configuration.MapHttpAttributeRoutes(new PrefixedDirectRouteProvider(routePrefix));
            configuration.EnsureInitialized();
        }

        /// <summary>
        /// Web API's own provider, with the global prefix put before each controller's prefix.
        /// </summary>
        private sealed class PrefixedDirectRouteProvider : DefaultDirectRouteProvider
        {
            private readonly string prefix;

            public PrefixedDirectRouteProvider(string routePrefix)
            {
                prefix = (routePrefix ?? string.Empty).Trim('/');
            }

            protected override string GetRoutePrefix(HttpControllerDescriptor controllerDescriptor)
            {
                string controllerPrefix = base.GetRoutePrefix(controllerDescriptor);
                if (string.IsNullOrEmpty(prefix)) return controllerPrefix;
                if (string.IsNullOrEmpty(controllerPrefix)) return prefix;
                return prefix + "/" + controllerPrefix;
            }
        }
    }
}
