using System;
using System.Diagnostics.CodeAnalysis;

using GalviNor.Core.Data;
using GalviNor.EnterpriseLibrary.Core.Serialization;

namespace GalviNor.Core.Services
{
	/// <summary>
	/// WCF ClientBase based command service client
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "4.0.0.0")]
	[System.Diagnostics.DebuggerStepThrough]
	public class WebServiceCommandClient : System.ServiceModel.ClientBase<IWebServiceCommand>, IWebServiceCommand, IServiceCommand
	{			
		/// <summary>
		/// Gets or sets the Class Provider used for XmlObject serialization (XML $type attribute)
		/// </summary>
		public GalviNor.Core.Runtime.IClassProvider ClassProvider { get; set; }

		public WebServiceCommandClient()
		{
		}

		public WebServiceCommandClient(string endpointConfigurationName) : 
			base(endpointConfigurationName)
		{
		}

		public WebServiceCommandClient(string endpointConfigurationName, string remoteAddress) : 
			base(endpointConfigurationName, remoteAddress)
		{
		}

		public WebServiceCommandClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
			base(endpointConfigurationName, remoteAddress)
		{
		}
        
		public WebServiceCommandClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
			base(binding, remoteAddress)
		{
		}

		public byte[] ExecuteCommand(byte[] messageBytes) 
		{
			return base.Channel.ExecuteCommand(messageBytes);
		}
		
		public string ExecuteCommandStream(System.IO.Stream messageStream) 
		{
			return base.Channel.ExecuteCommandStream(messageStream);
		}
		
		public string ExecuteCommandText(string messageText) 
		{
			return base.Channel.ExecuteCommandText(messageText);
		}
		
		public ServiceResult ExecuteCommandServiceRequest(ServiceRequest messageStream) 
		{
			return base.Channel.ExecuteCommandServiceRequest(messageStream);
		}
		
		public bool Ping() 
		{
			return base.Channel.Ping();
		}
	}


	/// <summary>
	/// Network Service Client class that connects to Web Services
	/// </summary>
	[SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification = "This class is instantiated in client UI, may have more coupling"), SuppressMessage("Microsoft.Design", "CA1053:StaticHolderTypesShouldNotHaveConstructors", Justification = "For JavaScript serialization, needs default constructor"), SuppressMessage("Microsoft.Maintainability", "CA1501:AvoidExcessiveInheritance", Justification = "This class is instantiated in client UI, may have more inheritance levels")]
	public class ServiceClient : IService, INameable, IUniquelyIdentifiable, IDateable
	{
		private WebServiceCommandClient webServiceCommandClient;
				
		/// <summary>
		/// Event raised when a server action request completes
		/// </summary>
		public event EventHandler<CommandExecutedEventArgs> Executed ;
		
		/// <summary>
		/// Event raised when a client Ping request completes
		/// </summary>
		public event EventHandler<PingedEventArgs> Pinged ;

		/// <summary>
		/// Default constructor. Assigns a WebServiceCommandClient using the default endpoint configuration.
		/// </summary>
		public ServiceClient() 
		{
			this.Id = Guid.NewGuid();
			this.webServiceCommandClient = new WebServiceCommandClient();
		}

		public ServiceClient(string endpointConfigurationName) 
		{
			this.Id = Guid.NewGuid();
			this.webServiceCommandClient = new WebServiceCommandClient(endpointConfigurationName);
		}


		public ServiceClient(int maxBufferSize, string endpointAddressUri)
		{
			this.Id = Guid.NewGuid();

			System.ServiceModel.Channels.CustomBinding binding = new System.ServiceModel.Channels.CustomBinding();

			binding.Name = "webServiceCommandBinding";

			System.ServiceModel.Channels.BinaryMessageEncodingBindingElement binaryMessageEncodingBindingElement = new System.ServiceModel.Channels.BinaryMessageEncodingBindingElement();
			binaryMessageEncodingBindingElement.MaxReadPoolSize = int.MaxValue;
			binaryMessageEncodingBindingElement.MaxWritePoolSize = int.MaxValue;
			binaryMessageEncodingBindingElement.MaxSessionSize = int.MaxValue;
			binaryMessageEncodingBindingElement.ReaderQuotas = new System.Xml.XmlDictionaryReaderQuotas();
			binaryMessageEncodingBindingElement.ReaderQuotas.MaxDepth = int.MaxValue;
			binaryMessageEncodingBindingElement.ReaderQuotas.MaxStringContentLength = int.MaxValue;
			binaryMessageEncodingBindingElement.ReaderQuotas.MaxArrayLength = int.MaxValue;
			binaryMessageEncodingBindingElement.ReaderQuotas.MaxBytesPerRead = int.MaxValue;
			binaryMessageEncodingBindingElement.ReaderQuotas.MaxNameTableCharCount = int.MaxValue;
			binding.Elements.Add(binaryMessageEncodingBindingElement);

			System.ServiceModel.Channels.HttpTransportBindingElement httpTransportBindingElement = new System.ServiceModel.Channels.HttpTransportBindingElement();
			httpTransportBindingElement.ManualAddressing = false;
			httpTransportBindingElement.MaxBufferPoolSize = maxBufferSize;
			httpTransportBindingElement.MaxReceivedMessageSize = maxBufferSize;
			httpTransportBindingElement.AllowCookies = false;
			httpTransportBindingElement.AuthenticationScheme = System.Net.AuthenticationSchemes.Anonymous;
			httpTransportBindingElement.BypassProxyOnLocal = false;
			httpTransportBindingElement.DecompressionEnabled = true;
			httpTransportBindingElement.KeepAliveEnabled = true;
			httpTransportBindingElement.MaxBufferSize = maxBufferSize;
			httpTransportBindingElement.ProxyAuthenticationScheme = System.Net.AuthenticationSchemes.Anonymous;
			httpTransportBindingElement.Realm = "";
			httpTransportBindingElement.TransferMode = System.ServiceModel.TransferMode.Buffered;
			httpTransportBindingElement.UnsafeConnectionNtlmAuthentication = false;
			httpTransportBindingElement.UseDefaultWebProxy = true;
			binding.Elements.Add(httpTransportBindingElement);

			System.ServiceModel.EndpointAddress endpointAddress = new System.ServiceModel.EndpointAddress(endpointAddressUri);
			this.webServiceCommandClient = new WebServiceCommandClient(binding, endpointAddress);
		}

		/// <summary>
		/// Gets or sets the Id
		/// </summary>
		public object Id { get; set; }

		/// <summary>
		/// Gets or sets the Name
		/// </summary>
		public string Name { get; set; }

		/// <summary>
		/// Gets or sets the CreationDate
		/// </summary>
		public DateTime CreationDate  { get; set; }

		/// <summary>
		/// Gets or sets the CreationUtcDate
		/// </summary>
		public DateTime CreationUtcDate  { get; set; }

		/// <summary>
		/// Gets or sets the DateOffset
		/// </summary>
		public decimal DateOffset  { get; set; }

		/// <summary>
		/// Executes a server action using the specified ServiceRequest object
		/// </summary>
		/// <param name="request">The ServiceRequest object specifies the action and the parameter class for the action </param>
		/// <returns>The ServiceResult object retrieved from the server.</returns>
		public ServiceResult ExecuteCommand(ServiceRequest request)
		{
			var binaryFormatter = new BinaryFormatter();

			var messageBytes =  binaryFormatter.Serialize(request);
			var resultBytes = webServiceCommandClient.ExecuteCommand( messageBytes );

            var serviceResult = (ServiceResult)binaryFormatter.Deserialize(resultBytes);
            webServiceCommandClient_ExecuteCommandCompleted(serviceResult);
            return serviceResult;
		}

		/// <summary>
		/// Executes a Ping on the server
		/// </summary>
		/// <returns>The Ping result returned by the server</returns>
		public bool Ping()
		{
			var result = this.webServiceCommandClient.Ping();
			webServiceCommandClient_PingCompleted(result);
			return result;
		}

		/// <summary>
		/// ExecuteCommandCompleted
		/// </summary>
		/// <param name="serviceResult"></param>
		private void webServiceCommandClient_ExecuteCommandCompleted(ServiceResult serviceResult)
		{
			if (Executed != null)
				Executed(this, new CommandExecutedEventArgs(serviceResult));
		}
		
		/// <summary>
		/// PingCompleted
		/// </summary>
		/// <param name="pingResult"></param>
		private void webServiceCommandClient_PingCompleted(bool pingResult)
		{
			if (Pinged != null)
				Pinged(this, new PingedEventArgs(pingResult));
		}
	}

}
