// Stand-in for the host platform's service layer: a client runs the plug-in's own ServiceHost
// subclass in-process, and a ServiceException comes back as a response with its error.
using System;
using System.Linq;
using HostStandIn;
using Jade.Client.Services;
using Jade.Server.Services;

namespace Jade.Client.Services {
    public enum ServiceErrorCode {
        Undefined,
        PluginNotInstalled,
        PluginNotEnabled,
        DataNotFound,
        OperationFailed
    }
}

namespace Jade.Services {
    public sealed class ServiceError {
        public const ServiceErrorCode OperationFailed = ServiceErrorCode.OperationFailed;

        public ServiceError(ServiceErrorCode code, string message) {
            Code = code;
            Message = message;
        }

        public ServiceErrorCode Code { get; }
        public string Message { get; }
    }

    public class ServiceResponse {
        public ServiceError Error { get; set; }
        public bool HasError => Error != null;
    }

    public class ServiceResponse<T> : ServiceResponse {
        public ServiceResponse() {
        }

        public ServiceResponse(T data) {
            Data = data;
        }

        public T Data { get; set; }
    }

    public abstract class ServiceClient<T> where T : class {
        protected TR Invoke<TR>(Func<T, TR> operation) where TR : ServiceResponse, new() {
            var host = HostRuntime.Types.First(t => t.BaseType != null && t.BaseType.IsGenericType
                && t.BaseType.GetGenericTypeDefinition() == typeof(ServiceHost<,>)
                && t.BaseType.GetGenericArguments()[0] == typeof(T));
            try {
                return operation((T)HostRuntime.Create(host));
            } catch (ServiceException ex) {
                return new TR { Error = new ServiceError(ex.Code, ex.Message) };
            }
        }
    }
}

namespace Jade.Server.Services {
    public abstract class ServiceHost<TContract, TService> where TService : TContract {
    }

    [AttributeUsage(AttributeTargets.Method)]
    public sealed class ServiceOperationAttribute : Attribute {
    }

    public class ServiceException : Exception {
        public ServiceException(ServiceErrorCode code, string message) : base(message) {
            Code = code;
        }

        public ServiceErrorCode Code { get; }
    }
}
