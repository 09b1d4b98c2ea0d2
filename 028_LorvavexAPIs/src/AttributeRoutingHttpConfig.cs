using System.Web.Http;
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
            GlobalConfiguration.Configuration.MapHttpAttributeRoutes("api");
        }
    }
}
