/*
 * Reads and writes policy module configuration through PolicyModuleService, and each action builds
 * that service around the controller's single PolicyModule instance. Every route id is an encoded
 * string that is decoded with Encryption.DecNumber before use. The read actions turn a null result
 * into a 404. Save first rejects a missing body with a 400, then turns a null result into a 500.
 */
using AttributeRouting.Web.Http;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DrataVia.Library;
using Lorvavex.APIs.Data.Rules;
using Lorvavex.APIs.Models.Requests;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Interfaces;

namespace Lorvavex.APIs.Controllers.Rules
{
    public class PolicyModuleController : BaseApiController
    {
        /// <summary>
        /// Created once for each controller instance and handed to every PolicyModuleService that
        /// the actions create.
        /// </summary>
        private readonly IPolicyModule management = new PolicyModule();

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("policymodule/{itemId}")]
        public HttpResponseMessage GetbyId(string itemId)
        {
            // A new service is made for each call, and the only state it receives is the shared
            // management field.
            var policyModuleService = new PolicyModuleService(management);
            var policyConfig = policyModuleService.GetConfig(Encryption.DecNumber(itemId));
            if (policyConfig != null)
            {
                return ResponseMessage(HttpStatusCode.OK, policyConfig);
            }

            return ResponseMessage(HttpStatusCode.NotFound);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Post")]
        [POST("policymodule/{itemId}")]
        [PUT("policymodule/{itemId}")]
        public HttpResponseMessage Save(string itemId, [FromBody] PolicyModuleConfigRequest request)
        {
            // A missing body is rejected before any decoding or saving takes place.
            if (request == null)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, "Request Param is required");
            }

            var policyModuleService = new PolicyModuleService(management);
            var policyConfig = policyModuleService.SaveConfig(Encryption.DecNumber(itemId), request);
            if (policyConfig != null)
            {
                return ResponseMessage(HttpStatusCode.OK, policyConfig);
            }

            // A null result from SaveConfig is reported as a server error rather than as not
            // found.
            return ResponseMessage(HttpStatusCode.InternalServerError);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("policymodule/{policyId}/params")]
        public HttpResponseMessage GetParams(string policyId)
        {
            var policyModuleService = new PolicyModuleService(management);
            // The route segment is named policyId here and is decoded the same way as itemId.
            var configParams = policyModuleService.GetConfigParams(Encryption.DecNumber(policyId));
            if (configParams != null)
            {
                return ResponseMessage(HttpStatusCode.OK, configParams);
            }

            return ResponseMessage(HttpStatusCode.NotFound);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("policymodule/{processid}/context")]
        public HttpResponseMessage GetContextValues(string processId)
        {
            var policyModuleService = new PolicyModuleService(management);
            var contextValues = policyModuleService.GetContextValues(Encryption.DecNumber(processId));
            if(contextValues != null)
            {
                return ResponseMessage(HttpStatusCode.OK, contextValues);
            }

            return ResponseMessage(HttpStatusCode.NotFound);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Get")]
        [GET("policymodule/{processid}/area")]
        public HttpResponseMessage GetArea(string processId)
        {
            var policyModuleService = new PolicyModuleService(management);
            var areaId = policyModuleService.GetAreaId(Encryption.DecNumber(processId));
            // Only a null area id produces the 404.
            if(areaId != null)
            {
                return ResponseMessage(HttpStatusCode.OK, areaId);
            }

            return ResponseMessage(HttpStatusCode.NotFound);
        }
    }
}
