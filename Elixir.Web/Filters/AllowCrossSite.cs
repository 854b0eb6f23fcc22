using System.Web.Mvc;

namespace Elixir.Web.Filters
{
    /// <summary>
    /// Lets pages of other sites call the action from a browser: every answer, an error
    /// included, carries Access-Control-Allow-Origin for any origin.
    /// </summary>
    public sealed class AllowCrossSite : ActionFilterAttribute
    {
        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            filterContext.HttpContext.Response.AddHeader("Access-Control-Allow-Origin", "*");
        }
    }
}
