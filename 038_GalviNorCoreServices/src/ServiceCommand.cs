/*
 * Loads a class provider, either from a configuration section or passed in, and builds one
 * ServiceBus from it to run ServiceRequests. The byte, stream and text entry points decode their
 * input according to the Encoder header and all funnel into the protected ExecuteCommand. That
 * method picks a serializer, which the Serializer header can override, and puts any SessionID
 * header on the request's session. It then runs ExecuteCommandServiceRequest and serializes the
 * result. Headers are read once per instance from ASP.NET or the WCF OperationContext and cached.
 * Command errors come back inside a serialized ServiceResult instead of being thrown.
 */
using System;
using System.IO;
using System.Web;
using System.Text;
using Encoding = System.Text.Encoding;
using System.ServiceModel.Channels;
using System.Configuration;
using System.Collections.Generic;
using System.ServiceModel;

using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;
using GalviNor.Core.Text;
using GalviNor.Core.Configuration;
using GalviNor.Core.Services.Configuration;
using System.Linq;

namespace GalviNor.Core.Services
{
    public class ServiceCommand : IServiceCommand
    {
        IClassProvider classProvider;
        /// <summary>
        /// CreateServiceBus builds the bus only while this is null, so after the first build it
        /// stays fixed for the instance's lifetime.
        /// </summary>
        ServiceBus bus;
        /// <summary>
        /// Filled on the first read of HttpHeaders and reused after that.
        /// </summary>
        IDictionary<string, string> httpHeaders;

        public ServiceBus serviceBus
        {
            get { return bus; }
            set { bus = value; }
        }

        /// <summary>
        /// If the app setting is missing or blank, nothing is loaded and ClassProvider stays null
        /// until it is assigned, and commands then return an error result.
        /// </summary>
        public ServiceCommand()
        {
            try
            {
                var serviceBusSectionName = "serviceBusConfigurationName";
                string configName = ConfigurationManager.AppSettings[serviceBusSectionName];

                if (!string.IsNullOrWhiteSpace(configName))
                {
                    object serviceBusSectionObject = ConfigurationManager.GetSection(configName);

                    if (serviceBusSectionObject == null)
                        throw new Exception(GetType().FullName + " Exception. There is not ServiceBus Configuration Section (Section name sould be '" + configName + "')");

                    // Assigning the property already builds the bus, so the CreateServiceBus call
                    // that follows finds it set and does nothing. A section that does not
                    // implement IClassProvider makes the cast throw, and the catch below handles
                    // it.
                    ClassProvider = (IClassProvider)serviceBusSectionObject;

                    CreateServiceBus();
                }                
            }
            catch (Exception ex)
            {
                string error = GetType().FullName + " Exception. ServiceCommand Constructor Error. Invalid format web/app .config file.";                
                Exception innerException = new Exception(error, ex);                
                ServiceResult result = new ServiceResult(new BaseException(innerException));
                WriteResponse(result.ToString());                
            }
        }

        /// <summary>
        /// Works like the parameterless constructor, but the section name is passed in directly
        /// instead of read from app settings.
        /// </summary>
        public ServiceCommand(string serviceBusConfigName)
        {
            try
            {
                object serviceBusSectionObject = ConfigurationManager.GetSection(serviceBusConfigName);

                if (serviceBusSectionObject == null)
                    throw new Exception(GetType().FullName + " Exception. There is not ServiceBus Configuration Section (Section name sould be '" + serviceBusConfigName + "')");

                ClassProvider = (IClassProvider)serviceBusSectionObject;

                CreateServiceBus();
            }
            catch (Exception ex)
            {
                string error = GetType().FullName + " Exception. ServiceCommand Constructor Error.";
                Exception innerException = new Exception(error, ex);
                ServiceResult result = new ServiceResult(new BaseException(innerException));
                WriteResponse(result.ToString());
            }
        }

        public ServiceCommand(IClassProvider classProvider)
        {
            try
            {
                ClassProvider = classProvider;

                CreateServiceBus();
            }
            catch (Exception ex)
            {
                string error = GetType().FullName + " Exception. ServiceCommand Constructor Error.";
                Exception innerException = new Exception(error, ex);
                ServiceResult result = new ServiceResult(new BaseException(innerException));
                WriteResponse(result.ToString());
            }
        }

        /// <summary>
        /// Every assignment calls CreateServiceBus, but a bus that already exists is not rebuilt
        /// for a new provider. Assigning null while no bus exists throws.
        /// </summary>
        public IClassProvider ClassProvider
        {
            get { return classProvider; }
            set 
            { 
                classProvider = value;
                CreateServiceBus();
            }
        }

        /// <summary>
        /// An empty dictionary counts as loaded and is kept. Assigning null makes the next read
        /// gather the headers again from the current context.
        /// </summary>
        public IDictionary<string, string> HttpHeaders
        {
            get
            {
                if (httpHeaders == null)
                    httpHeaders = GetHttpHeaders();

                return httpHeaders;
            }
            set
            {
                httpHeaders = value;
            }
        }

        protected void CreateServiceBus()
        {
            if (serviceBus == null)
            {
                if (ClassProvider == null)
                    throw new Exception("You must define a IClassProvider before creating a Service Bus.");

                serviceBus = new ServiceBus(ClassProvider);
            }                
        }

        /// <summary>
        /// ASP.NET request headers take precedence when an HttpContext exists. Otherwise WCF
        /// message headers are read first and then any HTTP request headers. For each name the
        /// first value found is kept, so a message header wins over an HTTP header of the same
        /// name. The dictionary uses the default case-sensitive comparer, so lookups such as
        /// "Serializer" must match the case of the stored key exactly.
        /// </summary>
        IDictionary<string, string> GetHttpHeaders()
        {
            IDictionary<string, string> headers = new Dictionary<string, string>();
            string value;

            // The case when the service is running inside of a Web application
            if (HttpContext.Current != null && HttpContext.Current.Request != null && HttpContext.Current.Request.Headers != null)
            {
                foreach (string key in HttpContext.Current.Request.Headers)
                {
                    try
                    {
                        // A header that fails to be added is skipped silently, so one bad entry
                        // does not abort the rest.
                        if (!headers.ContainsKey(key))
                            headers.Add(key, HttpContext.Current.Request.Headers[key]);
                    }
                    catch { }
                }
            }

            else if (OperationContext.Current != null && OperationContext.Current.IncomingMessageHeaders != null)
            {
                foreach (MessageHeaderInfo messageHeader in OperationContext.Current.IncomingMessageHeaders.ToList())
                {
                    if (!headers.ContainsKey(messageHeader.Name))
                    {
                        try
                        {
                            // Headers whose content cannot be read as a string throw here and are
                            // left out.
                            value = OperationContext.Current.IncomingMessageHeaders.GetHeader<string>(messageHeader.Name, messageHeader.Namespace);
                            headers.Add(messageHeader.Name, value);
                        }
                        catch { }
                    }
                }

                // Self-hosted web endpoints carry the headers in the HTTP request
                if (OperationContext.Current.IncomingMessageProperties.ContainsKey(HttpRequestMessageProperty.Name))
                {
                    var httpRequest = (HttpRequestMessageProperty)OperationContext.Current.IncomingMessageProperties[HttpRequestMessageProperty.Name];
                    foreach (string key in httpRequest.Headers)
                        if (!headers.ContainsKey(key))
                            headers.Add(key, httpRequest.Headers[key]);
                }
            }            
            
            return headers;
        }

        /// <summary>
        /// Example: the text path passes the JSON serializer, but a request with Serializer: X uses
        /// X instead. A SessionID header then overwrites any session id inside the deserialized
        /// request.
        /// </summary>
        protected object ExecuteCommand(string serializerType, object message)
        {
            ServiceResult result = new ServiceResult();
            ServiceRequest request = null;
            object output = null;
            string sessionID = null;            
            ISerializer serializer = null;
            IDictionary<string, string> headers = HttpHeaders;

            try
            {
                // Use a different serializer
                if (headers.ContainsKey("Serializer") && headers["Serializer"] != null)
                    serializerType = headers["Serializer"];                

                // Get the sessionID
                if (headers.ContainsKey("SessionID") && headers["SessionID"] != null)
                    sessionID = headers["SessionID"];                

                serializer = TypeFactory.Create<ISerializer>(serializerType);
                request = serializer.Deserialize<ServiceRequest>(message);
                if (sessionID != null)
                {
                    // A request that carries no session gets a new one, so that the header's id
                    // has a place to go.
                    if (request.Session == null)
                        request.Session = new ServiceSession();
                    request.Session.SessionId = sessionID;
                }
                result = ExecuteCommandServiceRequest(request);
                output = serializer.Serialize(result);
            }
            catch (Exception ex)
            {
                result.Value = null;
                result.Exception = new BaseException(ex);
                if (serializer == null)
                    serializer = TypeFactory.Create<ISerializer>(message is byte[] ? Default.BinarySerializer : Default.JsonSerializer);
                output = serializer.Serialize(result);
            }

            return output;
        }

        /// <summary>
        /// Without an Encoder header, the bytes go straight to the binary serializer and its output
        /// is returned as bytes. With one, the bytes are decoded to text, run through the JSON text
        /// path, and the reply text is encoded back with the same encoder.
        /// </summary>
        public byte[] ExecuteCommand(byte[] messageBytes)
        {           
            IDictionary<string, string> headers = HttpHeaders;
            string encoderType = null;

            // Get the Encoder, if exists
            if (headers.ContainsKey("Encoder") && headers["Encoder"] != null)
                encoderType = headers["Encoder"];            

            if (encoderType == null)
            {
                return (byte[])ExecuteCommand(Default.BinarySerializer, messageBytes);
            }
            else
            {
                IEncoding encoding = TypeFactory.Create<IEncoding>(encoderType);
                string messageText = encoding.Decode(messageBytes);
                string respondeText = ExecuteCommandText(messageText);
                return encoding.Encode(respondeText);
            }
        }

        /// <summary>
        /// Streams are always decoded to text, using the default encoder unless an Encoder header
        /// names another, and then follow the text path.
        /// </summary>
        public string ExecuteCommandStream(Stream messageStream)
        {
            IDictionary<string, string> headers = HttpHeaders;
            string encoderType = Default.Encoder;

            // Get the Encoder, if exists
            if (headers.ContainsKey("Encoder") && headers["Encoder"] != null)
                encoderType = headers["Encoder"];

            IEncoding encoding = TypeFactory.Create<IEncoding>(encoderType);
            string messageText = encoding.Decode(messageStream);

            return ExecuteCommandText(messageText);
        }

        public string ExecuteCommandText(string messageText)
        {
            // The serializer's output is turned into the returned string with ToString.
            return ExecuteCommand(Default.JsonSerializer, messageText).ToString();
        }

        /// <summary>
        /// Never throws: a missing provider or a bus failure becomes a ServiceResult with Value
        /// null and the exception set. Calling CreateServiceBus here lets a provider assigned after
        /// construction be used.
        /// </summary>
        public ServiceResult ExecuteCommandServiceRequest(ServiceRequest request)
        {
            ServiceResult result = new ServiceResult();

            try
            {
                CreateServiceBus();

                if (serviceBus == null)
                    throw new Exception("Service Bus has not been instanced.");

                result = serviceBus.ExecuteCommand(request);
            }
            catch (Exception ex)
            {
                result.Value = null;
                result.Exception = new BaseException(ex);
            }

            return result;
        }

        public bool Ping()
        {
            return true;
        }

        /// <summary>
        /// Writes to the ASP.NET response when an HttpContext exists. Under WCF without one, or
        /// with no context at all, the text goes to standard error instead.
        /// </summary>
        public void WriteResponse(string responseText)
        {
            HttpResponse response = null;

            if (HttpContext.Current != null)
                response = HttpContext.Current.Response;
            else if (OperationContext.Current != null)
                response = null;

            // Outside ASP.NET there is no response to write to
            if (response == null)
            {
                Console.Error.WriteLine(responseText);
                return;
            }

            response.ContentType = "text/plain; charset=utf-8";
            response.ContentEncoding = Encoding.UTF8;
            response.Write(responseText);
        }
    }
}
