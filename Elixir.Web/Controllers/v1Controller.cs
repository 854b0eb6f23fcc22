/*
 * Forwards each action's single string parameter to a fresh license-server service client and
 * turns the reply into an HTTP result. Generate, Release and Reserve pass any error to
 * RuleViolationManager.Throw, then return a file or a bare 200. Inquire, Issue, Confirm and
 * Statistics instead answer errors with a 400 whose details travel in headers, and otherwise
 * return the reply data as content.
 */
using Jade.Services;
using ProspectDirector.Web;
using System.Net;
using System.Web.Mvc;
using ProspectDirector.Web.Plugins;
using Elixir.Web.Filters;
using Data = Elixir.Services.LicenseServerServiceClient;

namespace Elixir.Web.Controllers
{
    /// <summary>
    /// Because the attribute sits on the class, every action here is reachable without
    /// authentication.
    /// </summary>
    [AllowAnonymous]
    public sealed class v1Controller : PluginController
    {

        public v1Controller()
        { 
        }

        [HttpGet()]
        public ActionResult Generate(string data)
        {
            var response = new Data().Generate(data);

            if (response.HasError)
                RuleViolationManager.Throw(response.Error);

            // The file is served from the path the service reports, with its MIME type and a
            // download name.
            return File(response.Data.FilePath, response.Data.MimeType, response.Data.FileName);
        }

        [HttpGet()]
        [AllowCrossSite()]
        public ActionResult Release(string data)
        {
            var response = new Data().Release(data);

            if (response.HasError)
                RuleViolationManager.Throw(response.Error);

            // Success carries no body, so callers see only the 200 status.
            return OK();
        }

        [HttpGet()]
        [AllowCrossSite()]
        public ActionResult Reserve(string data)
        {
            var response = new Data().Reserve(data);

            if (response.HasError)
                RuleViolationManager.Throw(response.Error);

            return OK();
        }

        [HttpGet()]
        public ActionResult Inquire(string data)
        {
            var response = new Data().Inquire(data);

            if (response.HasError)
                return BadRequest(response.Error);
            else
                return Content(response.Data);
        }

        [HttpPost()]
        public ActionResult Issue(string data)
        {
            var response = new Data().Issue(data);

            if (response.HasError)
                return BadRequest(response.Error);
            else
                return Content(response.Data);
        }

        [HttpPost()]
        public ActionResult Confirm(string data)
        {
            var response = new Data().Confirm(data);

            if (response.HasError)
                return BadRequest(response.Error);
            else
                return Content(response.Data);
        }

        [HttpPost()]
        public ActionResult Statistics(string data)
        {
            var response = new Data().Statistics(data);

            if (response.HasError)
                return BadRequest(response.Error);
            else
                return Content(response.Data);
        }

        /// <summary>
        /// Error details go into the error-code and error-message response headers rather than the
        /// body. Callers must read those headers to learn why the request failed.
        /// </summary>
        private ActionResult BadRequest(ServiceError err)
        {
            Response.AddHeader("error-code", err.Code.ToString());
            Response.AddHeader("error-message", err.Message);
            return new HttpStatusCodeResult(HttpStatusCode.BadRequest);
        }

        private ActionResult OK()
        {
            return new HttpStatusCodeResult(HttpStatusCode.OK);
        }

    }

}
