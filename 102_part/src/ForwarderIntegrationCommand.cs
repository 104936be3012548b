using System.ServiceModel;


[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
[System.ServiceModel.ServiceContractAttribute(ConfigurationName="IForwarderIntegrationCommand")]
public interface IForwarderIntegrationCommand {
    
    [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IForwarderIntegrationCommand/GetInvoiceIntegrationNumber", ReplyAction="http://tempuri.org/IForwarderIntegrationCommand/GetInvoiceIntegrationNumberRespons" +
        "e")]
    string GetInvoiceIntegrationNumber(string ISalesIntegratorConnectionId, string CustomerIntegrationCode, string PONumber, int OrderType, string connectionString);
}

[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
public partial class ForwarderIntegrationCommandClient : System.ServiceModel.ClientBase<IForwarderIntegrationCommand>, IForwarderIntegrationCommand {
    
    public ForwarderIntegrationCommandClient() {
    }
    
    public ForwarderIntegrationCommandClient(string endpointConfigurationName) : 
            base(endpointConfigurationName) {
    }
    
    public ForwarderIntegrationCommandClient(string endpointConfigurationName, string remoteAddress) : 
            base(endpointConfigurationName, remoteAddress) {
    }
    
    public ForwarderIntegrationCommandClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
            base(endpointConfigurationName, remoteAddress) {
    }
    
    public ForwarderIntegrationCommandClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
            base(binding, remoteAddress) {
    }
    
    public string GetInvoiceIntegrationNumber(string ISalesIntegratorConnectionId, string CustomerIntegrationCode, string PONumber, int OrderType, string connectionString) {
        return base.Channel.GetInvoiceIntegrationNumber(ISalesIntegratorConnectionId, CustomerIntegrationCode, PONumber, OrderType, connectionString);
    }
}
