// The customers controller that the work-order documents read final customers through (072's DBManagerCustomers).
using System.Collections.Generic;
using System.Linq;
using JalriNo.BusinessEntities;
using JalriNo.DataAccess;

namespace JalriNo.Customers.Controller
{
    public class CustomersController
    {
        public CustomersController(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        /// <summary>The final customer (a customer of type 1) with this id; null when none.</summary>
        public virtual ThinCustomer GetFinalCustomer(int finalCustomerId)
        {
            return new DBManagerCustomers(ConnectionString).GetThinCustomersByIds(new List<int> { finalCustomerId }).FirstOrDefault();
        }
    }
}
