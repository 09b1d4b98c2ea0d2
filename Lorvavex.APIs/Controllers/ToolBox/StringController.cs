/*
 * Replaces text in a supplied string through a GET action and a POST action that run the same
 * logic; neither action carries an authentication filter attribute. Errors, such as a null Value,
 * come back as a 400 that carries the exception.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using AttributeRouting.Web.Http;
using Lorvavex.APIs.Models.Requests;

namespace Lorvavex.APIs.Controllers.ToolBox
{
    public class StringController: BaseApiController
    {
        [AcceptVerbs("Get")]
        [GET("toolbox/string/replace")]
        public HttpResponseMessage ReplaceString(StringRequest request)
        {
            try
            {              
                string initialString = request.Value;

                // A missing Replacefrom defaults to a single space and a missing Replaceto to an
                // empty string, so by default spaces are removed: "a b c" becomes "abc". An empty
                // Replacefrom makes String.Replace throw, and the catch returns that as a 400.
                var replaceFrom = request.Replacefrom ?? " ";
                var stringReplace = initialString.Replace(replaceFrom, request.Replaceto ?? "");


                return ResponseMessage(HttpStatusCode.OK, stringReplace);
            }
            catch (Exception ex)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, ex);
            }
        }

        [AcceptVerbs("Post")]
        [POST("toolbox/string/replace")]
        public HttpResponseMessage ReplaceStringPost(StringRequest request)
        {
            try
            {
                // Follows the same steps and defaults as the GET action.
                string initialString = request.Value;

                var replaceFrom = request.Replacefrom ?? " ";
                var stringReplace = initialString.Replace(replaceFrom, request.Replaceto ?? "");

                return ResponseMessage(HttpStatusCode.OK, stringReplace);
            }
            catch (Exception ex)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, ex);
            }
        }
    }
}
