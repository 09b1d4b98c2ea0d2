/*
 * Exposes portals, areas and pages to token-authenticated callers, and each action creates a fresh
 * Data.PortalService for its call. Area and portal ids arrive as encoded strings and are turned
 * into numbers with Encryption.DecNumber before the service sees them. A null result from the
 * service becomes a 204 and anything else a 200. GetPortalById reuses the list call and filters
 * the list in memory.
 */
using AttributeRouting.Web.Http;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DrataVia.Library;
using DrataVia.ValdaRex.ValueObjects;
using Lorvavex.APIs.Models;

namespace Lorvavex.APIs.Controllers
{
    public class PortalController : BaseApiController
    {
        public PortalController()
        {

        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("portal")]
        public HttpResponseMessage ListPortals([FromUri]bool forceCheckEvenForSiteAdmin = true, [FromUri] bool adminMode = true)
        {
            var portals = new Data.PortalService().ListPortals(forceCheckEvenForSiteAdmin, adminMode);
            if (portals == null)
            {
                // Only a null list gives this 204, with the null list as its body; an empty list
                // that is not null still goes to 200.
                return ResponseMessage(HttpStatusCode.NoContent, portals);
            }

            return ResponseMessage(HttpStatusCode.OK, portals);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("portal/{id}")]
        public HttpResponseMessage GetPortalById(int id)
        {           
            // There is no single-portal lookup, so the whole list is loaded with both flags true,
            // matching ListPortals' defaults, and then searched for the id.
            var portals = new Data.PortalService().ListPortals(true, true);

            if (portals != null && portals.Any())
            {
                // For example, with portals 3 and 7, an id of 7 returns the second one; an id that
                // is not in the list gives null and falls through to the 404.
                var portal = portals.Where(p => p.Id == id).FirstOrDefault();

                if (portal != null)
                {
                    return ResponseMessage(HttpStatusCode.OK, portal);
                }              
            }

            // This covers a null list, an empty list and a missing id in the same way.
            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("areas")]
        public HttpResponseMessage GetAreas([FromUri] string category, [FromUri] string portalId)
        {
            // portalId arrives in encoded form, and DecNumber turns it into the number that
            // GetAreas receives along with category.
            var areas = new Data.PortalService().GetAreas(category, Encryption.DecNumber(portalId));

            if (areas == null)
            {
                return ResponseMessage(HttpStatusCode.NoContent, areas);
            }

            return ResponseMessage(HttpStatusCode.OK, areas);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("pages")]
        public HttpResponseMessage GetPages([FromUri] string category, [FromUri] string areaId)
        {
            var pages = new Data.PortalService().GetPages(category, Encryption.DecNumber(areaId));

            if (pages == null)
            {
                return ResponseMessage(HttpStatusCode.NoContent, pages);
            }

            return ResponseMessage(HttpStatusCode.OK, pages);
        }
    }
}
