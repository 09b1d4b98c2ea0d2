/*
 * Finds the first step item of a workflow item's first process, given the item's encoded id.
 * GetStepItem returns that step item's id encoded again, while OpenItemWindow redirects to the
 * item page with the encoded id in its query string. Neither action carries an authentication
 * filter attribute, and each returns any failure as a 400 that carries the exception.
 */
using AttributeRouting.Web.Http;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DrataVia.Library;
using DrataVia.WFWorkflow.Services;
using Lorvavex.APIs.Models.Requests;

namespace Lorvavex.APIs.Controllers.ToolBox
{
    public class WorkflowController: BaseApiController
    {
        [AcceptVerbs("Get")]
        [GET("toolbox/workflow/{id}/stepitem")]
        public HttpResponseMessage GetStepItem(string id)
        {
            try
            {
                var workflowItem = ItemWorkflow.GetInfo(Encryption.DecNumber(id));
                // FirstOrDefault gives null on an empty list, so the Id access on the next line
                // throws, and the catch returns that as a 400.
                var processItem = ItemProcesso.List(workflowItem.Id).FirstOrDefault();
                var stepItem = ItemProcesso.EtapaItem.List(processItem.Id).FirstOrDefault();

                return ResponseMessage(HttpStatusCode.OK, Encryption.EncNumber(stepItem.Id));
            }
            catch (Exception ex)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, ex);
            }
        }

        [AcceptVerbs("Get")]
        [GET("toolbox/workflow/{id}/openwindow")]
        public HttpResponseMessage OpenItemWindow(string id)
        {
           
            try
            {
                var workflowItem = ItemWorkflow.GetInfo(Encryption.DecNumber(id));
                var processItem = ItemProcesso.List(workflowItem.Id).FirstOrDefault();
                var stepItem = ItemProcesso.EtapaItem.List(processItem.Id).FirstOrDefault();

                // The encoded step item id is appended as is to a page path under
                // Settings.BaseAppUrl.
                var newURL = Settings.BaseAppUrl + "/WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx?ETAPAITEMID=" + Encryption.EncNumber(stepItem.Id);
              
                // A 302 Found with a Location header makes the client follow on to the item page.
                var response = Request.CreateResponse(HttpStatusCode.Found);
                
                response.Headers.Location = new Uri(newURL);

                return response;
            }
            catch (Exception ex)
            {
                return ResponseMessage(HttpStatusCode.BadRequest, ex);
            }
        }
    }
}
