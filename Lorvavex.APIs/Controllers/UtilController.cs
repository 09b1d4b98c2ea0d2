/*
 * Exposes Encryption.DecNumber and EncNumber to token-authenticated callers, so clients can
 * convert between the encoded string ids that other routes take and their numbers.
 */
using AttributeRouting.Web.Http;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DrataVia.Library;

namespace Lorvavex.APIs.Controllers
{
    public class UtilController : BaseApiController
    {
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("util/decnumber/{id}")]
        public HttpResponseMessage DecNumber(string id)
        {
            // Whatever DecNumber returns for the string is sent as the body, and no failure is
            // caught here.
            return ResponseMessage(HttpStatusCode.OK, Encryption.DecNumber(id));
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("util/encnumber/{id}")]
        public HttpResponseMessage EncNumber(int id)
        {
            return ResponseMessage(HttpStatusCode.OK, Encryption.EncNumber(id));
        }
    }
}
