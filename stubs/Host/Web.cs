// Stand-in for the host platform's web application (ProspectDirector.Web) and its settings.
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Compilation;
using System.Web.Mvc;
using System.Web.Routing;
using Jade.Core.Plugins;
using Jade.Data;
using Jade.Services;
using ProspectDirector.Core.Settings;

namespace ProspectDirector.Core.Settings
{
    public static class SystemSetting
    {
        /// <summary>The host's data folder: ELIXIR_DATA, else the "data-folder" setting.</summary>
        public static string DataFolder =>
            Environment.GetEnvironmentVariable("ELIXIR_DATA") ?? ConfigurationManager.AppSettings["data-folder"] ?? "data";

        /// <summary>The folder files are shared through: "shared" in the data folder.</summary>
        public static string GetSharedFolder() => Directory.CreateDirectory(Path.Combine(DataFolder, "shared")).FullName;
    }
}

namespace ProspectDirector.Web
{
    public sealed class RuleViolationException : Exception
    {
        public RuleViolationException(ServiceError error) : base(error.Message) => Error = error;

        public ServiceError Error { get; }
    }

    public static class RuleViolationManager
    {
        /// <summary>Ends the request with the rule the call broke: 400, its code and message.</summary>
        public static void Throw(ServiceError error) => throw new RuleViolationException(error);
    }

    /// <summary>The host's web application: opens the database, starts the plug-ins and routes
    /// {controller}/{action} to their controllers.</summary>
    public class HostApplication : HttpApplication
    {
        public void Application_Start()
        {
            HostDatabase.Open(SystemSetting.DataFolder);
            PluginRegistry.Load(BuildManager.GetReferencedAssemblies().Cast<Assembly>());
            RouteTable.Routes.MapRoute("plugins", "{controller}/{action}");
        }
    }
}

namespace ProspectDirector.Web.Plugins
{
    public abstract class PluginController : Controller
    {
        /// <summary>A rule violation answers 400 with error-code and error-message headers and
        /// the message as text.</summary>
        protected override void OnException(ExceptionContext filterContext)
        {
            if (!(filterContext.Exception is RuleViolationException violation)) return;
            filterContext.HttpContext.Response.AddHeader("error-code", violation.Error.Code.ToString());
            filterContext.HttpContext.Response.AddHeader("error-message", violation.Error.Message);
            filterContext.HttpContext.Response.StatusCode = 400;
            filterContext.Result = Content(violation.Error.Message);
            filterContext.ExceptionHandled = true;
        }
    }
}
