/*
 * Builds a shipping controller on the shared database base, holding a sales manager on the same
 * connection string, the user's full name, and lists that collect errors and unmatched products.
 */
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using JalriNo.Products.BusinessEntities;
using System.Collections.Generic;
using System.Data;


namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {

        /// <summary>
        /// Not initialized here, so it stays null until assigned.
        /// </summary>
        public System.Data.DataTable dtProductCreate;
        public List<string> ErrorList = new List<string>();
        public List<ThinProduct> productsNotMatch = new List<ThinProduct>();

        public ShippingController(string connectionString, string userFullName) : base(connectionString)
        {
            ConnectionString = connectionString;
            // Built from the connection string just stored, so sales queries use the same database
            // as the base class.
            DbSales = new DBManagerSales(ConnectionString);
            UserFullName = userFullName;

        }
        public string UserFullName { get; set; }
        public DBManagerSales DbSales { get; set; }
    }
}
