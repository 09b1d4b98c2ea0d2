/*
 * Exposes HTTP endpoints that manage rule repositories: creating, listing and fetching them by id
 * or family identifier, versioning, publishing, updating, deleting, handling their parameters and
 * rules, and exporting and importing them. Each action builds its own RuleRepositoryService over a
 * new RuleManagement, so no state is kept between requests. Numeric ids arrive as encoded strings
 * and are turned into integers with Encryption.DecNumber before they reach the service, while
 * family and repository identifiers pass through unchanged. Export and Download form a two-call
 * sequence linked by a cache key, and every action except Download carries the token
 * authentication filter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;
using AttributeRouting.Web.Http;
using Lorvavex.APIs.Controllers;
using Lorvavex.APIs.Data.Rules;
using Lorvavex.APIs.Models;
using Lorvavex.APIs.Models.Requests;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.APIs.Util;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Interfaces;
using DrataVia.Library;


namespace Lorvavex.APIs.Controllers.Rules
{
    public class RuleRepositoryController : BaseApiController
    {
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("POST")]
        [POST("rulerepository")]
        public HttpResponseMessage AddRuleRepository([FromBody] RuleRepositoryRequest request)
        {
            // A missing body binds to null, so the request is rejected with 400 before any service
            // work is done.
            if (request == null)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, "Request Param is required");
            }

            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.Save(request);

            // A non-null result is returned with 201 and the saved repository; a null result from
            // Save is answered with 500.
            if (repository != null) { return ResponseMessage(HttpStatusCode.Created, repository); }

            return ResponseMessage(HttpStatusCode.InternalServerError, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository")]
        public HttpResponseMessage ListAll([FromUri] string areaid, [FromUri] string orderbyFieldName = "", [FromUri] bool? orderAscending = true, 
            [FromUri] string title = "", [FromUri] bool? withChildrenGrouped = true, [FromUri] string frontOrderbyFieldName = "", [FromUri]bool frontOrderAscending = true
            )
        {
            // The nullable flags can still bind to null when the query gives them without a usable
            // value. Resetting them to true keeps the .Value reads below from throwing
            // InvalidOperationException.
            if(!orderAscending.HasValue)
            {
                orderAscending = true;
            }

            if (!withChildrenGrouped.HasValue)
            {
                withChildrenGrouped = true;
            }

            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // Only areaid is decoded. The ordering names and the title filter go through as given,
            // so empty strings reach the service, and frontOrderAscending is a plain bool that
            // needs no fallback.
            var repositories = service.List(Encryption.DecNumber(areaid), orderbyFieldName, orderAscending.Value, title, withChildrenGrouped.Value, frontOrderbyFieldName, frontOrderAscending);
            return ResponseMessage(HttpStatusCode.OK, repositories);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository/{id}")]
        public HttpResponseMessage GetbyId(string id)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // A null repository means nothing matched the decoded id, and the action answers 404.
            var repository = service.GetbyId(Encryption.DecNumber(id));
            
            if (repository != null) { return ResponseMessage(HttpStatusCode.OK, repository); }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository/{familyidentifier}/current")]
        public HttpResponseMessage GetCurrent(string familyidentifier)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // Unlike the id routes, familyidentifier is passed to the service without decoding.
            var repository = service.GetCurrentActive(familyidentifier);

            if (repository != null) { return ResponseMessage(HttpStatusCode.OK, repository); }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository/{familyidentifier}/edit")]
        public HttpResponseMessage GetEdit(string familyidentifier)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // Follows the same pattern as GetCurrent, but goes through GetCurrentEdit; a null
            // result gives 404.
            var repository = service.GetCurrentEdit(familyidentifier);

            if (repository != null) { return ResponseMessage(HttpStatusCode.OK, repository); }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        /// <summary>
        /// Create a new version based on family identifier
        /// </summary>
        /// <param name="repIdentifier"></param>
        /// <returns></returns>
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("POST")]
        [POST("rulerepository/{repIdentifier}")]
        public HttpResponseMessage GetNewVersion(string repIdentifier)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // repIdentifier is passed undecoded. A null result is reported as 404 rather than 500,
            // so the action reads it as the identifier not being found.
            var repository = service.GetNewVersion(repIdentifier);

            if (repository != null) { return ResponseMessage(HttpStatusCode.Created, repository); }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }


        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("PUT")]
        [PUT("rulerepository/{repositoryid}/publish")]
        public HttpResponseMessage Publish(string repositoryid)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // No lookup comes before this call and no result is checked, so 204 is returned unless
            // the service throws.
            service.Publish(Encryption.DecNumber(repositoryid));
            return ResponseMessage(HttpStatusCode.NoContent);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("PUT")]
        [PUT("rulerepository/{repositoryid}")]
        public HttpResponseMessage Update(string repositoryid, [FromBody] RuleRepositoryRequest request)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // The repository is loaded first so that an unknown id gives 404. The loaded entity is
            // then handed to Save together with the request body.
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));
            
            if(repository != null)
            {
                var repup = service.Save(request, repository);
                // As in AddRuleRepository, null from Save becomes 500.
                if (repup != null) { return ResponseMessage(HttpStatusCode.OK, repup); }
                return ResponseMessage(HttpStatusCode.InternalServerError, null);
            }
            
            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("DELETE")]
        [DELETE("rulerepository/{repositoryid}")]
        public HttpResponseMessage Delete(string repositoryid)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // As with Publish, no existence check comes first, and 204 is returned unless the
            // service throws.
            service.Delete(Encryption.DecNumber(repositoryid));
            return ResponseMessage(HttpStatusCode.NoContent);
        }

      
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository/{repositoryid}/params")]
        public HttpResponseMessage ListRuleParameters(string repositoryid, [FromUri] string title = "")
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            // The repository is resolved first; ListRuleParameters receives the entity, not the
            // id, along with the optional title filter.
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));

            if (repository != null)
            {
                var result = service.ListRuleParameters(repository, title);
                return ResponseMessage(HttpStatusCode.OK, result);
            }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("PUT")]
        [PUT("rulerepository/{repositoryid}/params")]
        public HttpResponseMessage SaveRuleParameters(string repositoryid, [FromBody] IEnumerable<RuleParameterRequest> request)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));

            if (repository != null)
            {
                // SaveParams gets the whole parameter collection from the body and the loaded
                // repository; null from it means 500.
                var result = service.SaveParams(request, repository);
                if (result != null)
                {
                    return ResponseMessage(HttpStatusCode.OK, result);
                }
                return ResponseMessage(HttpStatusCode.InternalServerError, null);
            }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository/{repositoryid}/rules")]
        public HttpResponseMessage ListRules(string repositoryid)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));

            if (repository != null)
            {
                // Rules are listed from the loaded entity, so an unknown repository id gives 404
                // rather than an empty list.
                var result = service.ListRules(repository);
                return ResponseMessage(HttpStatusCode.OK, result);
            }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("POST")]
        [POST("rulerepository/{repositoryid}/rule")]
        public HttpResponseMessage AddRule(string repositoryid, [FromBody] RuleRequest request)
        {
            if (request == null)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, "Request Param is required");
            }

            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));

            if (repository != null)
            {
                // SaveRules receives 0 as the rule id here, while UpdateRule passes a decoded rule
                // id, so this one service call serves both adding and updating a rule.
                var result = service.SaveRules(request, repository, 0);
                return ResponseMessage(HttpStatusCode.Created, result);
            }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("PUT")]
        [PUT("rulerepository/{repositoryid}/rule/{ruleid}")]
        public HttpResponseMessage UpdateRule(string repositoryid, [FromBody] RuleRequest request, string ruleid)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));

            if (repository != null)
            {
                // ruleid is decoded and passed as the third argument to the same SaveRules call
                // that AddRule uses.
                var result = service.SaveRules(request, repository, Encryption.DecNumber(ruleid));
                return ResponseMessage(HttpStatusCode.OK, result);
            }

            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("DELETE")]
        [DELETE("rulerepository/{repositoryid}/rule/{ruleid}")]
        public HttpResponseMessage DeleteRule(string repositoryid, string ruleid)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(Encryption.DecNumber(repositoryid));
            if (repository != null)
            {
                // DeleteRule takes a RuleRequest argument, so an empty one is built here; the rule
                // to remove is named by the decoded ruleid.
                RuleRequest request = new RuleRequest();
                service.DeleteRule(request, repository, Encryption.DecNumber(ruleid));
                return ResponseMessage(HttpStatusCode.NoContent);
            }
            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("GET")]
        [GET("rulerepository/{id}/export")]
        public HttpResponseMessage Export(string id)
        {
            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(Encryption.DecNumber(id));
            if (repository != null)
            {
                // Issues a fresh GUID key and caches the still-encoded id string under it. Nothing
                // is decoded here, so Download must decode what it reads back. A key is issued
                // only for an id that resolved to a repository at the time of the call.
                var key = Guid.NewGuid().ToString();
                CacheManagement.SaveToCache(key, id);
                return ResponseMessage(HttpStatusCode.OK, key);
            }
            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        /// <summary>
        /// No authentication filter is applied; access depends on holding a key that Export placed
        /// in the cache.
        /// </summary>
        [AcceptVerbs("GET")]
        [GET("rulerepository/{cachekey}/download")]
        public HttpResponseMessage Download(string cachekey)
        {
            int id = 0;
            // A key that is not in the cache gives 404 before any decoding.
            var obj = CacheManagement.GetFromCache(cachekey);
            if(obj != null)
            {
                id = Encryption.DecNumber(obj.ToString());
                // The entry is removed as soon as it is read, so each key works for one download;
                // a second request with the same key gets 404.
                CacheManagement.RemoveFromCache(cachekey);
            }
            else
            {
                return ResponseMessage(HttpStatusCode.NotFound, null);
            }    

            RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
            var repository = service.GetbyId(id);
            if (repository != null)
            {
                // ExportHelper.Export takes an array of contents, so the single string from
                // ExportContent is wrapped in a one-element list. The repository name is coerced
                // into a valid file name for the download.
                var content = new List<string> { service.ExportContent(id)};
                return ExportHelper.Export(repository.Name.CoerceValidFileName(), content.ToArray(), repository.Id);              
            }
            return ResponseMessage(HttpStatusCode.NotFound, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("POST")]
        [POST("rulerepository/{areaId}/import")]
        public HttpResponseMessage Import(string areaId, [FromUri] string newName = "", [FromUri] bool asNewRepFamily = false)
        {
            // Files are read from the current HttpContext instead of a bound parameter; when
            // nothing is uploaded the action returns 400.
            var httpRequest = System.Web.HttpContext.Current.Request;
            if (httpRequest.Files.Count > 0)
            {
                // Enumerating HttpFileCollection yields form field names, so file is a key string.
                // The return inside the loop means only the first uploaded file is processed.
                foreach (string file in httpRequest.Files)
                {
                    var contents = ImportHelper.Import(file);
                    RuleRepository result = null;
                    // Each content entry is imported in turn with a new service, and only the last
                    // ImportContent result is returned. If the file yields no contents, the
                    // response is 200 with null.
                    foreach (var c in contents)
                    {
                        RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
                        result = service.ImportContent(ImportHelper.GetJson(c), Encryption.DecNumber(areaId), newName, asNewRepFamily);
                    }                        
                    return ResponseMessage(HttpStatusCode.OK, result);
                }
            }

            return ResponseMessage(HttpStatusCode.BadRequest, null);
        }

        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("POST")]
        [POST("rulerepository/{areaId}/checkimport")]
        public HttpResponseMessage CheckImport(string areaId)
        {
            var httpRequest = System.Web.HttpContext.Current.Request;
            if (httpRequest.Files.Count > 0)
            {
                foreach (string file in httpRequest.Files)
                {
                    // As in Import, only the first file is handled.
                    var contents = ImportHelper.Import(file);
                    var result = false;
                    // The answer is the CheckContent result for the last content entry; an empty
                    // contents list leaves it false.
                    foreach (var c in contents)
                    {   
                        RuleRepositoryService service = new RuleRepositoryService(new RuleManagement());
                        result = service.CheckContent(ImportHelper.GetJson(c), Encryption.DecNumber(areaId));
                    }                    
                    return ResponseMessage(HttpStatusCode.OK, result);
                }
            }

            return ResponseMessage(HttpStatusCode.BadRequest, null);
        }

    }
}
