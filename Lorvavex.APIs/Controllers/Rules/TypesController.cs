/*
 * Serves three read-only lookup lists: operators, logical operators and parameter type
 * definitions. Each is fetched from a new RuleRepositoryService over a new RuleManagement and
 * returned with 200.
 */
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;
using AttributeRouting.Web.Http;
using Lorvavex.APIs.Controllers;
using Lorvavex.APIs.Data.Rules;
using Lorvavex.APIs.Models;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Interfaces;

namespace Lorvavex.APIs.Controllers.Rules
{
    public class TypesController : BaseApiController
    {
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("operators")]
        public HttpResponseMessage ListOperators()
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // No arguments or ids are involved, so there is no 404 path; whatever the service
            // returns is sent with 200.
            var operators = service.ListOperators();
            return ResponseMessage(HttpStatusCode.OK, operators);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("logicaloperators")]
        public HttpResponseMessage ListLogicalOperators()
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var operators = service.ListLogicalOperators();
            return ResponseMessage(HttpStatusCode.OK, operators);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("paramtypesdef")]
        public HttpResponseMessage ListParamTypes()
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // The variable is named operators, but it holds the result of ListParamTypes.
            var operators = service.ListParamTypes();
            return ResponseMessage(HttpStatusCode.OK, operators);
        }
    }
}
