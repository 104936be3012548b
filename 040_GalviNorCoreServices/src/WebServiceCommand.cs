/*
 * Exposes the service bus to remote callers as a byte-level command endpoint. Each request is
 * deserialized into a ServiceRequest and run through one ServiceBus built at construction, and the
 * ServiceResult is serialized back.
 */
using System;
using System.Configuration;
using System.ServiceModel;
using GalviNor.EnterpriseLibrary.Core.Serialization;
using GalviNor.Core.Services;

namespace GalviNor.Core.Services
{
    /// <summary>
    /// Single instance mode means one object, and so one ServiceBus, serves every call.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    [System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode = System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Allowed)]
    public class WebServiceCommand : IWebServiceCommand {

        private ServiceBus serviceBus;

        public WebServiceCommand() {
            // If the serviceBusConfigurationName setting is missing, AppSettings returns null, so
            // Trim throws and construction fails.
            string serviceBusName = ConfigurationManager.AppSettings["serviceBusConfigurationName"].Trim();
            this.serviceBus = new ServiceBus(serviceBusName);
        }

        public byte[] ExecuteCommand(byte[] messageBytes) {
            BinaryFormatter bf = new BinaryFormatter();
            var request = (ServiceRequest)bf.Deserialize(messageBytes);
            ServiceResult serviceResult = serviceBus.ExecuteCommand(request);
            return bf.Serialize(serviceResult);
        }

        public bool Ping() {
            return true;
        }

        /// <summary>
        /// Follows exactly the same deserialize, execute and serialize path as ExecuteCommand.
        /// </summary>
        public byte[] Trace(byte[] messageBytes) {
            BinaryFormatter bf = new BinaryFormatter();
            var request = (ServiceRequest)bf.Deserialize(messageBytes);
            ServiceResult serviceResult = serviceBus.ExecuteCommand(request);
            return bf.Serialize(serviceResult);
        }

    }
}
