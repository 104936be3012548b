// The document contract that RFSaleOrderDocument implements: one HTML string per sale order line.
using JalriNo.BusinessEntities;

namespace JalriNo.Production.Controller
{
    public interface ISaleOrderDocument
    {
        string GetHTMLSaleOrderDocument(SaleOrderLine saleOrderLine);
    }
}
