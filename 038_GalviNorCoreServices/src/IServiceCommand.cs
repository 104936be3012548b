/*
 * Declares the entry points a service command offers: raw bytes, a stream, text, an already built
 * ServiceRequest, plus a Ping liveness check.
 */
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Channels;

using GalviNor.Core.Runtime;

namespace GalviNor.Core.Services
{
    public interface IServiceCommand
    {
        IClassProvider ClassProvider { get; set; }

        byte[] ExecuteCommand(byte[] messageBytes);

        string ExecuteCommandStream(Stream messageStream);

        string ExecuteCommandText(string messageText);

        ServiceResult ExecuteCommandServiceRequest(ServiceRequest request);

        bool Ping();
    }
}
