using System.ServiceModel;


[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
[System.ServiceModel.ServiceContractAttribute(ConfigurationName="IForwarderWinWebServiceCommand")]
public interface IForwarderWinWebServiceCommand {
    
    [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IForwarderWinWebServiceCommand/ExecuteCommandBytes", ReplyAction="http://tempuri.org/IForwarderWinWebServiceCommand/ExecuteCommandBytesResponse")]
    byte[] ExecuteCommandBytes(byte[] messageBytes);
    
    [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IForwarderWinWebServiceCommand/ExecuteCommandBytesFromXml", ReplyAction="http://tempuri.org/IForwarderWinWebServiceCommand/ExecuteCommandBytesFromXmlResp" +
        "onse")]
    byte[] ExecuteCommandBytesFromXml(byte[] messageBytes);
    
    [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IForwarderWinWebServiceCommand/ExecuteCommandBigBytesFromXml", ReplyAction="http://tempuri.org/IForwarderWinWebServiceCommand/ExecuteCommandBigBytesFromXml" +
        "Response")]
    byte[] ExecuteCommandBigBytesFromXml(byte[] messageBytes);
}

[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
public partial class ForwarderWinWebServiceCommandClient : System.ServiceModel.ClientBase<IForwarderWinWebServiceCommand>, IForwarderWinWebServiceCommand {
    
    public ForwarderWinWebServiceCommandClient() {
    }
    
    public ForwarderWinWebServiceCommandClient(string endpointConfigurationName) : 
            base(endpointConfigurationName) {
    }
    
    public ForwarderWinWebServiceCommandClient(string endpointConfigurationName, string remoteAddress) : 
            base(endpointConfigurationName, remoteAddress) {
    }
    
    public ForwarderWinWebServiceCommandClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
            base(endpointConfigurationName, remoteAddress) {
    }
    
    public ForwarderWinWebServiceCommandClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
            base(binding, remoteAddress) {
    }
    
    public byte[] ExecuteCommandBytes(byte[] messageBytes) {
        return base.Channel.ExecuteCommandBytes(messageBytes);
    }
    
    public byte[] ExecuteCommandBytesFromXml(byte[] messageBytes) {
        return base.Channel.ExecuteCommandBytesFromXml(messageBytes);
    }
    
    public byte[] ExecuteCommandBigBytesFromXml(byte[] messageBytes) {
        return base.Channel.ExecuteCommandBigBytesFromXml(messageBytes);
    }
}
