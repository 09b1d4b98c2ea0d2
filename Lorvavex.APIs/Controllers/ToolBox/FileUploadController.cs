/*
 * Forwards one stored workflow attachment to a URL given by the caller, as multipart form data.
 * The encoded item id is decoded and the item's attachments are listed. Only attachments whose
 * file name matches the request, ignoring case, and whose access list accepts the current user's
 * roles are kept. If any remain, the file is read from the item's folder and posted with headers
 * supplied by the caller. Any exception, including finding no match, becomes a 400 that carries
 * the exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using System.Web.Http;
using AttributeRouting.Web.Http;
using DrataVia.AccessManagement;
using DrataVia.Library;
using DrataVia.WFWorkflow.Services;
using Lorvavex.APIs.Models.Requests;

namespace Lorvavex.APIs.Controllers.ToolBox
{
    public class FileUploadController : BaseApiController
    {
        [ApiAuthenticationFilter(ApiAuthenticationType.Token)]
        [AcceptVerbs("Post")]
        [POST("toolbox/fileupload")]
        public HttpResponseMessage UploadFile(FileUploadRequest uploadRequest)
        {
            try
            {
                var itemId = Encryption.DecNumber(uploadRequest.Itemid);

                var listAttachments = ItemWorkflow.Anexo.List(itemId, -1, true, false);
                var currentUser = UserManager.GetUser(HttpContext.Current.User.Identity.Name);

                // For example, a requested "Report.PDF" matches a stored "report.pdf", and that
                // attachment is then kept only if IsUserInRoles accepts the user id against its
                // ListaAcesso.
                var listAttachmentFound = listAttachments.Where(a => a.NomeArquivo.Equals(uploadRequest.Attachment, StringComparison.InvariantCultureIgnoreCase))
                    .Where(a => DrataVia.AccessManagement.Security.IsUserInRoles(currentUser.Id.ToString(), a.ListaAcesso)).ToList()
                    .ToList();
                   

                if (listAttachmentFound?.Any() ?? false)
                {
                    // The path is built from the item folder plus the requested name, not the
                    // stored name.
                    var path = ItemWorkflow.GetItemPath(itemId, true) + "/" + uploadRequest.Attachment;

                    var client = new HttpClient();

                    // Each parameter pair becomes a default header on the outgoing request.
                    foreach ((string key, string value) in uploadRequest.Parameters)
                    {
                        client.DefaultRequestHeaders.Add(key, value);
                    }

                    client.BaseAddress = new Uri(uploadRequest.Url);
                    client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                    var formContent = new MultipartFormDataContent();

                    var content = new ByteArrayContent(System.IO.File.ReadAllBytes(path));
                    var mimeType = MimeMapping.GetMimeMapping(path);
                    content.Headers.ContentType = MediaTypeHeaderValue.Parse(mimeType);
                    formContent.Add(content, "file", Path.GetFileName(path));

                    // Blocks on the async post, and the remote response object itself is handed to
                    // ResponseMessage as the body.
                    var result = client.PostAsync(uploadRequest.Url, formContent).Result;
                    
                    return ResponseMessage(HttpStatusCode.OK, result);
                }

                // Thrown so that the catch turns a missing or inaccessible attachment into a 400,
                // the same as any other failure.
                throw new Exception("Upload attachment not found");
            }
            catch (Exception ex) 
            {
                return ResponseMessage(HttpStatusCode.BadRequest, ex);
            }
        }
    }
}
