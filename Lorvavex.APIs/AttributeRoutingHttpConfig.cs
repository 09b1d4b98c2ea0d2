using System.Web.Http;
using System.Web.Http.Dispatcher;
using AttributeRouting.Web.Http;

namespace Lorvavex.APIs
{
    /// <summary>
    /// Registers the [GET]/[POST]/[PUT]/[DELETE] routes of the API controllers. They answer under
    /// "api/", where the program's other Web API routes live (api/lorvavex/..., api/formconfig/...),
    /// e.g. api/rulerepository/{id}. Call it once, before the MVC routes are registered.
    /// </summary>
    public static class AttributeRoutingHttpConfig
    {
        public static void Start()
        {
            // The controllers are searched for here already; on Mono the search must pass over the
            // types it can't load (ZallavanAppLoader sets the same search, later).
            GlobalConfiguration.Configuration.Services.Replace(typeof(IHttpControllerTypeResolver), new DefaultHttpControllerTypeResolver(DrataVia.Api.ZallavanAppLoader.IsLoadableController));
            GlobalConfiguration.Configuration.MapHttpAttributeRoutes("api");
        }
    }
}
