// The sales controller that the work-order documents read sale orders through (072's DBManagerSales).
using JalriNo.BusinessEntities;
using JalriNo.DataAccess;

namespace JalriNo.Sales.Controller
{
    public class SalesController
    {
        public SalesController(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        public virtual ThinSaleOrder GetThinSaleOrder(int orderId)
        {
            return new DBManagerSales(ConnectionString).GetThinSaleOrder(orderId);
        }
    }
}
