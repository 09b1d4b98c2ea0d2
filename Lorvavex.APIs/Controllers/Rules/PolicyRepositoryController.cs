/*
 * Exposes token-authenticated HTTP endpoints for policy repositories and the policies inside them,
 * plus export, download, import and import-check of repository content. Each action builds a fresh
 * PolicyRepositoryService over the controller's two management fields. Where the service needs a
 * numeric id, the action turns the route or query string into one through DecNumber. A null
 * service result becomes NotFound, NoContent or InternalServerError. Actions on a repository's
 * policies first load the repository by id and only then act on it. Export and Download work as a
 * pair: Export parks the id in the cache under a fresh GUID, and Download trades that GUID for the
 * exported file once.
 */
using AttributeRouting.Web.Http;
using Lorvavex.APIs.Data.Rules;
using Lorvavex.APIs.Models.Requests;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.APIs.Util;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Interfaces;
using System.Web.Http;
using DrataVia.Library;

namespace Lorvavex.APIs.Controllers.Rules
{
	public class PolicyRepositoryController : BaseApiController
	{
		/// <summary>
		/// Both management objects are created with the controller and handed to every
		/// PolicyRepositoryService built in its actions, so all services within one controller
		/// instance share them.
		/// </summary>
		private readonly IPolicyManagement management = new PolicyManagement();
		private readonly IRuleManagement ruleManagement = new RuleManagement();

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("POST")]
		[POST("policyrepository")]
		public HttpResponseMessage AddPolicy([FromBody] PolicyRepositoryRequest request)
		{
			// A missing body binds to null, so reject it with 400 before the service is touched.
			if (request == null)
			{
				return this.ResponseMessage(HttpStatusCode.BadRequest, "Request Param is required");
			}

			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repository = service.Save(request);

			if (repository != null)
			{
				return this.ResponseMessage(HttpStatusCode.Created, repository);
			}

			// A null from Save after a valid request is reported as a server-side failure, hence
			// 500 rather than 400.
			return this.ResponseMessage(HttpStatusCode.InternalServerError);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository")]
		public HttpResponseMessage List(
			[FromUri] string areaid,
			[FromUri] string orderbyFieldName = "",
			[FromUri] bool? orderAscending = true,
			[FromUri] string title = "",
			[FromUri] string frontOrderbyFieldName = "",
			[FromUri] bool frontOrderAscending = true)
		{

			// The nullable parameter may still arrive null, so default it to ascending; otherwise
			// .Value below would throw.
			if (orderAscending == null) orderAscending = true;
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// The frontOrder pair passes straight through to the service; ListPublished takes no
			// equivalent pair.
			var repositories = service.List(areaid.DecNumber(), orderbyFieldName, orderAscending.Value, title, frontOrderbyFieldName, frontOrderAscending);
			// A null list is answered with 204 rather than an empty 200.
			if (repositories != null)
			{
				return this.ResponseMessage(HttpStatusCode.OK, repositories);
			}

			return this.ResponseMessage(HttpStatusCode.NoContent);
		}
		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository/published")]
		public HttpResponseMessage ListPublished(
			[FromUri] string areaid,
			[FromUri] string orderbyFieldName = "",
			[FromUri] bool? orderAscending = true,
			[FromUri] string title = "")
		{

			if (orderAscending == null) orderAscending = true;
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repositories = service.ListPublished(areaid.DecNumber(), orderbyFieldName, orderAscending.Value, title);
			if (repositories != null)
			{
				return this.ResponseMessage(HttpStatusCode.OK, repositories);
			}

			return this.ResponseMessage(HttpStatusCode.NoContent);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository/{id}")]
		public HttpResponseMessage GetbyId(string id)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// Here a null means the id matched nothing, so the answer is 404 rather than the 204
			// the list actions give.
			var repository = service.Get(id.DecNumber());
			if (repository != null)
			{
				return this.ResponseMessage(HttpStatusCode.OK, repository);
			}

			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("POST")]
		[POST("policyrepository/{repIdentifier}")]
		public HttpResponseMessage GetNewVersion(string repIdentifier)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// repIdentifier goes to the service as the raw string, without DecNumber, unlike the
			// numeric-id routes; a created version is answered with 201.
			var repository = service.GetNewVersion(repIdentifier);
			if (repository != null)
			{
				return this.ResponseMessage(HttpStatusCode.Created, repository);
			}
			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository/{familyidentifier}/current")]
		public HttpResponseMessage GetCurrent(string familyidentifier)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// familyidentifier is passed as the raw string key, not run through DecNumber, as in
			// GetEdit below.
			var repository = service.GetCurrentActive(familyidentifier);

			if (repository != null)
			{
				return this.ResponseMessage(HttpStatusCode.OK, repository);
			}
			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository/{familyidentifier}/edit")]
		public HttpResponseMessage GetEdit(string familyidentifier)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repository = service.GetCurrentEdit(familyidentifier);

			if (repository != null)
			{
				return this.ResponseMessage(HttpStatusCode.OK, repository);
			}
			return this.ResponseMessage(HttpStatusCode.NotFound);
			
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("PUT")]
		[PUT("policyrepository/{repositoryid}/publish")]
		public HttpResponseMessage Publish(string repositoryid)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// The outcome of Publish is not inspected, so 204 is returned whether or not the id
			// matched a repository.
			service.Publish(repositoryid.DecNumber());

			return this.ResponseMessage(HttpStatusCode.NoContent);
		}


		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("PUT")]
		[PUT("policyrepository/{repositoryid}")]
		public HttpResponseMessage Update(string repositoryid, [FromBody] PolicyRepositoryRequest request)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// Loading first lets an unknown id yield 404; the loaded repository is then handed
			// with the request to the two-argument Save overload.
			var repository = service.Get(repositoryid.DecNumber());

			if (repository != null)
			{
				var updatedRepository = service.Save(request, repository);

				if (updatedRepository != null)
				{
					return this.ResponseMessage(HttpStatusCode.OK, updatedRepository);
				}

				return this.ResponseMessage(HttpStatusCode.InternalServerError);
			}

			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("DELETE")]
		[DELETE("policyrepository/{repositoryid}")]
		public HttpResponseMessage Delete(string repositoryid)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// As with Publish, 204 is returned without checking what Delete did.
			service.Delete(repositoryid.DecNumber());

			return this.ResponseMessage(HttpStatusCode.NoContent);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository/{repositoryid}/policies")]
		public HttpResponseMessage ListPolicies(string repositoryid)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// Policies are listed from the loaded repository object rather than from the id, so an
			// unknown id stops here with 404.
			var repository = service.Get(repositoryid.DecNumber());

			if (repository != null)
			{
				var policies = service.ListPolicies(repository);

				if (repository != null)
				{
					return this.ResponseMessage(HttpStatusCode.OK, policies);
				}

				return this.ResponseMessage(HttpStatusCode.InternalServerError);
			}

			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("POST")]
		[POST("policyrepository/{repositoryid}/policy")]
		public HttpResponseMessage AddPolicy(string repositoryid, [FromBody] PolicyRequest request)
		{
			if (request == null)
			{
				return this.ResponseMessage(HttpStatusCode.BadRequest, "Request Param is required");
			}

			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			// The repository must exist before a policy is saved into it; an unknown id gives 404
			// and a null from SavePolicy gives 500.
			var repository = service.Get(repositoryid.DecNumber());

			if (repository != null)
			{
				var policy = service.SavePolicy(request, repository);

				if (policy != null)
				{
					return this.ResponseMessage(HttpStatusCode.OK, policy);
				}

				return this.ResponseMessage(HttpStatusCode.InternalServerError);
			}

			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("PUT")]
		[PUT("policyrepository/{repositoryid}/policy")]
		public HttpResponseMessage UpdatePolicy(string repositoryid, [FromBody] PolicyRequest request)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repository = service.Get(repositoryid.DecNumber());

			if (repository != null)
			{
				// This calls the same SavePolicy as the POST route; the two routes differ in verb
				// and in the null-body check the POST performs first.
				var policy = service.SavePolicy(request, repository);

				if (policy != null)
				{
					return this.ResponseMessage(HttpStatusCode.OK, policy);
				}

				return this.ResponseMessage(HttpStatusCode.InternalServerError);
			}

			return this.ResponseMessage(HttpStatusCode.NotFound);
		}


		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("DELETE")]
		[DELETE("policyrepository/{repositoryid}/policy/{alias}")]
		public HttpResponseMessage DeletePolicy(string repositoryid, string alias)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repository = service.Get(repositoryid.DecNumber());

			if (repository != null)
			{
				// The delete request is built here with only Alias set from the route; the other
				// PolicyRequest members stay at their defaults.
				var request = new PolicyRequest();
				request.Alias = alias;
				service.DeletePolicy(request, repository);

				if (repository != null)
				{
					return this.ResponseMessage(HttpStatusCode.NoContent);
				}

				return this.ResponseMessage(HttpStatusCode.InternalServerError);
			}

			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("GET")]
		[GET("policyrepository/{id}/export")]
		public HttpResponseMessage Export(string id)
		{
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repository = service.Get(id.DecNumber());
			if (repository != null)
			{
				// The random GUID string serves as a handle: the raw route id string is cached
				// under it and the GUID is returned, for the caller to pass to Download.
				var url = System.Guid.NewGuid().ToString();
				CacheManagement.SaveToCache(url, id);

				return this.ResponseMessage(HttpStatusCode.OK, url);
			}
			return this.ResponseMessage(HttpStatusCode.NotFound);
		}

		/// <summary>
		/// This action carries no ApiAuthenticationFilter, unlike the others; the cache key
		/// obtained from Export is what leads to the repository.
		/// </summary>
		[AcceptVerbs("GET")]
		[GET("policyrepository/{cachekey}/download")]
		public HttpResponseMessage Download(string cachekey)
		{
			int Id = 0;
			var identifier = CacheManagement.GetFromCache(cachekey);
			if (identifier != null)
			{
				Id = identifier.ToString().DecNumber();
				// The entry is removed straight after reading, so each key works once; a second
				// Download with the same key gets 404.
				CacheManagement.RemoveFromCache(cachekey);
			}
			else
			{
				return this.ResponseMessage(HttpStatusCode.NotFound);
			}
			var service = new PolicyRepositoryService(this.management, this.ruleManagement);
			var repository = service.Get(Id);
			if (repository != null)
			{
				// ExportContent yields one string, wrapped into an array for ExportHelper.Export;
				// the file name is the repository name passed through CoerceValidFileName.
				var json = new List<string> { service.ExportContent(Id) };

				return ExportHelper.Export(repository.Name.CoerceValidFileName(), json.ToArray(), repository.Id, true);
			}
			return this.ResponseMessage(HttpStatusCode.NotFound);
		}


		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("POST")]
		[POST("policyrepository/{areaId}/import")]
		public HttpResponseMessage Import(string areaId,
			[FromUri] string newName = "",
			[FromUri] bool? asNewRepFamily = false	)
		{
			// A null flag is normalised to false so that .Value below cannot throw.
			if (asNewRepFamily == null) asNewRepFamily = false;
			var httpRequest = System.Web.HttpContext.Current.Request;
			if (httpRequest.Files.Count > 0)
			{
				// The return at the end of this loop body means only the first uploaded file key
				// is processed; any later keys are not read.
				foreach (var item in httpRequest.Files.Keys)
				{
					var files = ImportHelper.Import((string)item);
					PolicyRepository policyRep = null;


					// Entries are visited in descending string order, and only those whose name
					// contains policy-repository.json are imported. If several match, policyRep
					// holds the last import; if none match, the response is 200 with a null body.
					foreach (var f in files.OrderByDescending(o => o))
					{
						if (f.Contains("policy-repository.json"))
						{
							var service = new PolicyRepositoryService(this.management, this.ruleManagement);
							policyRep = service.ImportContent(ImportHelper.GetJson(f), areaId.DecNumber(), newName, asNewRepFamily.Value);

							// A failed import ends the request at once with 500, so later matching
							// entries are not attempted.
							if (policyRep == null) return this.ResponseMessage(HttpStatusCode.InternalServerError, "An error occured during the import process. Please, check the errors log for more info.");
						}

					}
					return this.ResponseMessage(HttpStatusCode.OK, policyRep);
				}
			}

			// With no uploaded files in the request, the answer is 400.
			return this.ResponseMessage(HttpStatusCode.BadRequest);
		}

		[ApiAuthenticationFilter(ApiAuthenticationType.Token)]
		[AcceptVerbs("POST")]
		[POST("policyrepository/{areaId}/checkimport")]
		public HttpResponseMessage CheckImport(string areaId )
		{
			var httpRequest = System.Web.HttpContext.Current.Request;
			if (httpRequest.Files.Count > 0)
			{
				// This mirrors Import's loop: only the first file key is read, entries go in
				// descending order, and the flag reflects the last matching policy-repository.json
				// entry. With no match it stays false.
				foreach (var item in httpRequest.Files.Keys)
				{
					var files = ImportHelper.Import((string)item);
					bool policyRepOver = false;

					foreach (var f in files.OrderByDescending(o => o))
					{
						if (f.Contains("policy-repository.json"))
						{
							var service = new PolicyRepositoryService(this.management, this.ruleManagement);
							// CheckContent inspects the content against the target area without
							// importing it; its boolean is returned as the 200 body.
							policyRepOver = service.CheckContent(ImportHelper.GetJson(f), areaId.DecNumber());
						}

					}
					return this.ResponseMessage(HttpStatusCode.OK, policyRepOver);
				}
			}

			return this.ResponseMessage(HttpStatusCode.BadRequest);
		}
	};
}
