/*
 * Declares a WCF service contract whose two operations take strings (and one int) and return a
 * string.
 */
using System.ServiceModel;

namespace GalviNor.Core.Services
{
    /// <summary>
    /// The integration service contract that WinWebServiceIntegrationCommand serves.
    /// </summary>
    [ServiceContract]
    public interface IWinWebServiceIntegrationCommand
    {
        /// <summary>
        /// The caller passes the connection string on every call.
        /// </summary>
        [OperationContract]
        string GetInvoiceIntegrationNumber(string ISalesIntegratorConnectionId, string CustomerIntegrationCode, string PONumber, int OrderType, string connectionString);

        /// <summary>
        /// Any parsing of both string arguments is left to the implementing class.
        /// </summary>
        [OperationContract]
        string DoTransfer(string companyCodes, string weekId);
    }
}
