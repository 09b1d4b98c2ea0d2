using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;

namespace Lorvavex.APIs.Controllers
{
    /// <summary>
    /// Base of the API controllers. Answers are built on the request, so the content goes out in
    /// the format the client accepts (JSON by default). No authentication is set here: each action
    /// names its own ApiAuthenticationFilter, and the ones without it are open.
    /// </summary>
    public abstract class BaseApiController : ApiController
    {
        protected HttpResponseMessage ResponseMessage(HttpStatusCode statusCode)
        {
            return Request.CreateResponse(statusCode);
        }

        protected HttpResponseMessage ResponseMessage(HttpStatusCode statusCode, object content)
        {
            return Request.CreateResponse(statusCode, content);
        }

        /// <summary>
        /// The text goes out as it is (text/plain), not as a JSON string.
        /// </summary>
        protected HttpResponseMessage TextResponseMessage(HttpStatusCode statusCode, string text)
        {
            HttpResponseMessage response = Request.CreateResponse(statusCode);
            response.Content = new StringContent(text ?? string.Empty, Encoding.UTF8, "text/plain");
            return response;
        }
    }
}
