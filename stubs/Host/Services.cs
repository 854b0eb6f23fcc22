// Stand-in for the host platform's service layer (Jade.Services, Jade.Server.Services): a call
// through a client runs the service class in process, inside a host session and transaction.
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using Jade.Data;
using Jade.Logging;

namespace Jade.Services
{
    public sealed class ServiceError
    {
        public ServiceError(int code, string message)
        {
            Code = code;
            Message = message;
        }

        public int Code { get; }
        public string Message { get; }
    }

    public class ServiceResponse
    {
        public ServiceResponse() { }

        public ServiceResponse(ServiceError error) => Error = error;

        public static ServiceResponse OK => new ServiceResponse();

        public ServiceError Error { get; }
        public bool HasError => Error != null;
    }

    public class ServiceResponse<T> : ServiceResponse
    {
        public ServiceResponse(T data) => Data = data;

        public ServiceResponse(ServiceError error) : base(error) { }

        public T Data { get; }
    }

    /// <summary>Base of a service's client: Channel calls the service that implements TContract.</summary>
    public abstract class ServiceClient<TContract> where TContract : class
    {
        protected TContract Channel { get; } = (TContract)new ServiceChannel<TContract>().GetTransparentProxy();
    }

    internal sealed class ServiceChannel<TContract> : RealProxy
    {
        private static readonly ILog Log = LogManager.GetLogger<ServiceChannel<TContract>>();
        private static readonly Lazy<Type> Service = new Lazy<Type>(FindService);

        public ServiceChannel() : base(typeof(TContract)) { }

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            var method = (MethodInfo)call.MethodBase;
            var map = Service.Value.GetInterfaceMap(typeof(TContract));
            var target = map.TargetMethods[Array.IndexOf(map.InterfaceMethods, method)];
            if (Log.IsDebugEnabled)
                Log.DebugFormat("{0}({1})", method.Name, string.Join(", ", target.GetParameters().Select(p =>
                    p.IsDefined(typeof(Server.Services.NotLoggedAttribute)) ? "***" : call.Args[p.Position])));
            object result;
            try
            {
                result = target.IsDefined(typeof(Server.Services.SessionOperationAttribute))
                    ? InSession(target, call.Args) : Call(target, call.Args);
            }
            catch (Server.Services.ServiceException e)
            {
                result = Activator.CreateInstance(method.ReturnType, new ServiceError(e.Code, e.Message));
            }
            return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
        }

        private static object InSession(MethodInfo target, object[] args)
        {
            using (new CoreSession())
            using (var transaction = new CoreTransaction())
            {
                try
                {
                    var result = Call(target, args);
                    transaction.Commit();
                    return result;
                }
                catch
                {
                    transaction.Rollback();
                    throw;
                }
            }
        }

        private static object Call(MethodInfo target, object[] args)
        {
            try
            {
                return target.Invoke(Activator.CreateInstance(Service.Value, true), args);
            }
            catch (TargetInvocationException e) when (e.InnerException != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        private static Type FindService() =>
            AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).SelectMany(Types)
                .First(t => !t.IsAbstract && t.BaseType != null && t.BaseType.IsGenericType &&
                    t.BaseType.GetGenericTypeDefinition() == typeof(Server.Services.ServiceHost<,>) && t.BaseType.GetGenericArguments()[0] == typeof(TContract));

        private static Type[] Types(Assembly assembly)
        {
            try { return assembly.GetTypes(); }
            catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null).ToArray(); }
        }
    }
}

namespace Jade.Services.Contracts
{
    public sealed class ExportResponse
    {
        public string FileName { get; set; }
        public string FilePath { get; set; }
        public string MimeType { get; set; }
    }
}

namespace Jade.Server.Services
{
    /// <summary>Base of a service class that implements TContract.</summary>
    public abstract class ServiceHost<TContract, TService> where TService : ServiceHost<TContract, TService>
    {
        protected static readonly ILog Log = LogManager.GetLogger<TService>();
    }

    /// <summary>An error the caller receives as its code and message.</summary>
    public sealed class ServiceException : Exception
    {
        public ServiceException(int code, string message) : base(message) => Code = code;

        public int Code { get; }
    }

    /// <summary>The operation runs in a host session and transaction: committed when it returns,
    /// rolled back when it throws.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class SessionOperationAttribute : Attribute { }

    /// <summary>The parameter's value is left out of the call log.</summary>
    [AttributeUsage(AttributeTargets.Parameter)]
    public sealed class NotLoggedAttribute : Attribute { }
}
