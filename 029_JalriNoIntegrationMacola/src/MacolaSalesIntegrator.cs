/*
 * Answers sales integration-number lookups for orders and invoices by passing the customer
 * account, PO number and order type unchanged to one data-access object.
 */
using JalriNo.Integration.Core;
using System.Xml.Serialization;
using JalriNo.Integration.Macola.DataAccess;

namespace JalriNo.Integration.Macola
{
    public class MacolaSalesIntegrator : ISalesIntegrator
    {
        /// <summary>
        /// Set only in the constructor and used by both lookups, so all calls share one connection
        /// string.
        /// </summary>
        private MacolaSalesDataAccess salesDataAccess;

        #region Constructors

        public MacolaSalesIntegrator(string dbConnectionString)
        {
            this.salesDataAccess = new MacolaSalesDataAccess(dbConnectionString);
        }

        #endregion // Constructors
        
        #region Methods

        /// <summary>
        /// Returns whatever the data-access layer returns, with no checks or conversion here.
        /// </summary>
        public string GetOrderIntegrationNumber(string customerAccountNumber, string poNumber, OrderType type)
        {
            return this.salesDataAccess.GetOrderIntegrationNumber(customerAccountNumber, poNumber, type);
        }

        public string GetInvoiceIntegrationNumber(string customerAccountNumber, string poNumber, OrderType type)
        {
            return this.salesDataAccess.GetInvoiceIntegrationNumber(customerAccountNumber, poNumber, type);
        }

        #endregion // Methods
    }
}
