/*
 * Repeats the IServiceCommand members with WCF attributes so that each becomes a service
 * operation. Four of them are POST endpoints that take a wrapped request body and return JSON. The
 * byte-array operation has no WebInvoke, so it gets no such web binding of its own.
 */
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Channels;

using GalviNor.Core.Runtime;

namespace GalviNor.Core.Services
{
    [ServiceContract]
    public interface IWebServiceCommand : IServiceCommand
    {
        [OperationContract]
        byte[] ExecuteCommand(byte[] messageBytes);

        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.WrappedRequest, ResponseFormat = WebMessageFormat.Json)]
        string ExecuteCommandStream(Stream messageStream);

        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.WrappedRequest, ResponseFormat = WebMessageFormat.Json)]
        string ExecuteCommandText(string messageText);        

        /// <summary>
        /// This is the only operation that also declares a JSON request format, so ServiceRequest
        /// arrives as a deserialized object.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.WrappedRequest, ResponseFormat = WebMessageFormat.Json, RequestFormat = WebMessageFormat.Json)]
        ServiceResult ExecuteCommandServiceRequest(ServiceRequest messageStream);

        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.WrappedRequest, ResponseFormat = WebMessageFormat.Json)]
        bool Ping();
    }
}
