/*
 * Declares a JSON-over-POST WCF contract with two operations, each taking one wrapped
 * GetDataViewArgs body and returning a DataViewJsonResult.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using GalviNor.Core.Data;

namespace GalviNor.Core.Services {
    [ServiceContract]
    public interface IWebServiceJsonDataViewCommand {
        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.WrappedRequest, ResponseFormat = WebMessageFormat.Json, RequestFormat = WebMessageFormat.Json)]
        DataViewJsonResult GetJsonDataView(GetDataViewArgs args);

        /// <summary>
        /// Because of WrappedRequest, the JSON body must wrap the argument under its parameter
        /// name, args.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.WrappedRequest, ResponseFormat = WebMessageFormat.Json, RequestFormat = WebMessageFormat.Json)]
        DataViewJsonResult GetEdiDocumentsJsonDataView(GetDataViewArgs args);

    }
}
