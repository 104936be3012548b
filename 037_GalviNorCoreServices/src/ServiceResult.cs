/*
 * Carries the outcome of executing a ServiceRequest, either a value or a BaseException, tagged
 * with the request id, service name and method name so it can be matched back to its call. A
 * result renders to text through an ISerializer, which can be passed in directly, resolved from a
 * type name through TypeFactory, or taken from Default.JsonSerializer.
 */
using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;
using System;

namespace GalviNor.Core.Services
{
    public class ServiceResult
    {
        BaseException exception;

        string requestID;

        object value;

        string serviceName;
        string methodName;

        public ServiceResult()
        {
        }

        public ServiceResult(ServiceRequest request)
        {
            // A null request leaves the three identifying fields null instead of throwing.
            if (request != null)
            {
                RequestID = request.RequestID;
                ServiceName = request.ServiceName;
                MethodName = request.MethodName;
            }
        }

        public ServiceResult(BaseException exception)
        {
            if (exception != null)
                Exception = exception;
        }

        public BaseException Exception { get => exception; set => exception = value; }
        public string RequestID { get => requestID; set => requestID = value; }
        public object Value { get => value; set => this.value = value; }

        public string ServiceName { get => serviceName; set => serviceName = value; }
        public string MethodName { get => methodName; set => methodName = value; }



        public string ToString(ISerializer formatter)
        {
            string result = "";
            // The whole result object, including Exception and Value, is serialized, and ToString
            // is applied to whatever Serialize returns; the formatter must be non-null.
            result = formatter.Serialize(this).ToString();

            return result;
        }

        public string ToString(string formatterType)
        {
            string result = "";
            // The name is resolved by TypeFactory, so it must name a type that factory can create
            // as an ISerializer.
            ISerializer formatter = TypeFactory.Create<ISerializer>(formatterType);
            result = ToString(formatter);

            return result;
        }

        public override string ToString()
        {
            // Plain ToString, including string concatenation and interpolation, yields the JSON
            // form of the result rather than the type name.
            return ToString(Default.JsonSerializer);
        }
    }
}
