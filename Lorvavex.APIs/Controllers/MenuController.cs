/*
 * Returns a menu by alias to token-authenticated callers, loading it with Tools.LoadMenuInfo and
 * wrapping the result in the API's Menu model.
 */
using AttributeRouting.Web.Http;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DrataVia.Menu;
using DrataVia.Objects;

namespace Lorvavex.APIs.Controllers
{
    public class MenuController: BaseApiController
    {     
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("menu/{menuAlias}")]
        public HttpResponseMessage MenuTest(string menuAlias)
        {
            if (!string.IsNullOrEmpty(menuAlias))
            {
                // The culture is fixed here and passed by ref, so LoadMenuInfo may change it, but
                // the reply does not use it afterwards.
                var culture = "pt-BR";
                DrataVia.Objects.Menu menu = new DrataVia.Objects.Menu();
                Tools.LoadMenuInfo(menuAlias, ref menu, ref culture, true, true);

                return ResponseMessage(HttpStatusCode.OK, new Models.Menu(menu));
            }

            // A null or empty alias ends here with a 400.
            return ResponseMessage(HttpStatusCode.BadRequest, "Menu Alias must be informed to list a menu");
        }
    }
}
