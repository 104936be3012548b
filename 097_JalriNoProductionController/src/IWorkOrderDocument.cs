// The document contract that the work-order document classes implement: one HTML string per production work order.
using JalriNo.BusinessEntities;

namespace JalriNo.Production.Controller
{
    public interface IWorkOrderDocument
    {
        string GetHTMLWorkOrderDocument(ProductionWorkOrder productionWorkOrder, bool blViewPayment);
    }
}
