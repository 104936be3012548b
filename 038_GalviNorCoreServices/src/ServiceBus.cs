using System;
using System.Configuration;
using System.Linq;
using System.Reflection;

using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Services
{
    /// <summary>
    /// Runs a ServiceRequest on the class registered under its ServiceName: creates the class with
    /// its configured parameters, calls MethodName with the request's Args (and GenericParams) and
    /// returns a ServiceResult holding the value, or the exception when the call fails.
    /// </summary>
    public class ServiceBus
    {
        IClassProvider classProvider;

        public ServiceBus(IClassProvider classProvider)
        {
            this.classProvider = classProvider;
        }

        public ServiceBus(string serviceBusConfigName)
        {
            classProvider = ConfigurationManager.GetSection(serviceBusConfigName) as IClassProvider;

            if (classProvider == null)
                throw new Exception(GetType().FullName + " Exception. There is not ServiceBus Configuration Section (Section name sould be '" + serviceBusConfigName + "')");
        }

        public IClassProvider ClassProvider { get { return classProvider; } }

        public ServiceResult ExecuteCommand(ServiceRequest request)
        {
            ServiceResult result = new ServiceResult(request);

            try
            {
                if (request == null)
                    throw new ArgumentNullException("request");

                IClass serviceClass = classProvider.GetObjectContainer().GetObject(request.ServiceName);

                if (serviceClass == null)
                    throw new Exception(GetType().FullName + " Exception. Service '" + request.ServiceName + "' is not registered.");

                // Args are built from Params when there are any; serialized Params are turned back
                // into objects of their Type first.
                if (request.Params != null && request.Params.Count > 0)
                {
                    if (request.Serialized)
                    {
                        ISerializer serializer = TypeFactory.Create<ISerializer>(string.IsNullOrWhiteSpace(request.SerializerType) ? Default.JsonSerializer : request.SerializerType);
                        foreach (Parameter param in request.Params.Where(item => item.SerializedValue))
                            Parameter.DeserializeValue(param, serializer);
                    }
                    request.Args = null;
                }

                var genericTypes = Parameter.BuildTypes(request.GenericParams);
                object[] args = request.Args == null ? new object[0] : request.Args.ToArray();

                RuntimeObject service = new RuntimeObject(serviceClass);
                result.Value = service.InvokeMethod(request.MethodName, genericTypes == null ? null : genericTypes.ToArray(), args);
            }
            catch (Exception ex)
            {
                result.Value = null;
                result.Exception = new BaseException(ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex);
            }

            return result;
        }
    }
}
