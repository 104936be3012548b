/*
 * Serves data views as compact JSON by relaying each call to a named service on the service bus.
 * Each request builds its own ServiceBus from configuration and a fresh session of random GUIDs,
 * so nothing is kept between calls. The EDI path makes a second bus call for the total item count
 * and passes that count into the JSON result, while the general path passes -1 instead.
 */
using System;
using System.Configuration;
using System.ServiceModel;
using System.Collections.Generic;
using GalviNor.Core.Services;
using GalviNor.Core.Data;

namespace GalviNor.Core.Services {
    /// <summary>
    /// Concurrent calls are allowed within one session, and the class holds no fields, so all state
    /// stays in locals.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerSession, ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    [System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode = System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Allowed)]
    public class WebServiceJsonDataViewCommand : IWebServiceJsonDataViewCommand {

        public DataViewJsonResult GetJsonDataView(GetDataViewArgs args) {
            ServiceResult result = ProcessDataView(args);
            // When the bus returns no value, the caller gets an empty result rather than an error.
            if (result.Value == null) {
                return new DataViewJsonResult();
            }
            DataView dataView = ((DataViewResult)result.Value).DataView;

            DataViewJsonResult dataViewJsonResult = new DataViewJsonResult();
            // -1 is given as the item count because this path never asks for a total.
            dataViewJsonResult.CompactDataViewForJson(dataView, -1);

            return dataViewJsonResult;
        }

        public DataViewJsonResult GetEdiDocumentsJsonDataView(GetDataViewArgs args) {
            int itemCount;
            ServiceResult result = ProcessEdiDocumentsJsonDataView(args, out itemCount);

            if (result.Value == null) {
                return new DataViewJsonResult();
            }

            DataView dataView = ((DataViewResult)result.Value).DataView;

            DataViewJsonResult dataViewJsonResult = new DataViewJsonResult();
            dataViewJsonResult.CompactDataViewForJson(dataView, itemCount);

            return dataViewJsonResult;
                        
        }

        /// <summary>
        /// Issues GetDataView, then reuses the same request object, with the same args, for
        /// GetDataViewTotalItems.
        /// </summary>
        private ServiceResult ProcessEdiDocumentsJsonDataView(GetDataViewArgs getDataViewArgs, out int itemCount) {
            string serviceBusName = ConfigurationManager.AppSettings["serviceBusConfigurationName"].Trim();
            ServiceBus serviceBus = new ServiceBus(serviceBusName);
            var request = new ServiceRequest {
                ServiceName = "EdiDocumentsBaseService",
                Session = new ServiceSession {
                    SessionId = Guid.NewGuid().ToString(),
                    UserId = Guid.NewGuid().ToString(),
                    SystemClientId = Guid.NewGuid().ToString()
                },
                MethodName = "GetDataView",
                Args = new List<Object> {
                    getDataViewArgs
                }
            };
            ServiceResult result = serviceBus.ExecuteCommand(request);

            // The second call gets a new random session instead of reusing the first one's.
            request.Session = new ServiceSession {
                SessionId = Guid.NewGuid().ToString(),
                UserId = Guid.NewGuid().ToString(),
                SystemClientId = Guid.NewGuid().ToString()
            };
            request.MethodName = "GetDataViewTotalItems";
            ServiceResult resultTotal = serviceBus.ExecuteCommand(request);
            // A null total leaves itemCount at 0, so a view that has rows can still report zero
            // items.
            itemCount = 0;
            if (resultTotal.Value != null) {
                itemCount = (int)resultTotal.Value;
            }

            return result;
        }

        /// <summary>
        /// Works like the EDI path but targets JalriNoBaseService and makes a single call.
        /// </summary>
        private ServiceResult ProcessDataView(GetDataViewArgs getDataViewArgs) {
            string serviceBusName = ConfigurationManager.AppSettings["serviceBusConfigurationName"].Trim();
            ServiceBus serviceBus = new ServiceBus(serviceBusName);
            var request = new ServiceRequest {
                ServiceName = "JalriNoBaseService",
                Session = new ServiceSession {
                    SessionId = Guid.NewGuid().ToString(),
                    UserId = Guid.NewGuid().ToString(),
                    SystemClientId = Guid.NewGuid().ToString()
                },
                MethodName = "GetDataView",
                Args = new List<Object> {
                    getDataViewArgs
                }
            };
            return serviceBus.ExecuteCommand(request);
        }
    }
}
