/*
 * Integration tests that start the whole program in-process and drive it over HTTP. The fixture
 * picks a free loopback port, passes the base address to Program.Start, and disposes every host it
 * got back once the test class finishes. Each test posts to one endpoint (text, JSON, stream,
 * forms handler, binary channel, forwarder or JSON data view) and checks the result. Most tests
 * reuse ScriptRequest, which asks SqlDataScriptingService to script a one-column view, so they can
 * compare against a fixed SELECT statement. Failing requests are expected to come back as a normal
 * response whose result carries an exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using GalviNor.Core.Data;
using GalviNor.Core.Services;
using GalviNor.Core.Services.Host;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace GalviNor.Core.Services.Tests
{
    /// <summary>
    /// The program's start, run in-process on a free loopback port with this project's App.config.
    /// </summary>
    public class HostFixture : IDisposable
    {
        /// <summary>
        /// Holds every object that Program.Start returned; Dispose shuts each one down in list
        /// order.
        /// </summary>
        readonly List<IDisposable> hosts;

        public HostFixture()
        {
            // Binding to port 0 lets the operating system choose a free port. The listener is
            // stopped right away so that the host can bind that port itself.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            // The trailing slash is needed because every caller appends a relative path such as
            // "WinWebServiceCommand.svc/Ping" directly.
            BaseAddress = "http://127.0.0.1:" + port + "/";
            hosts = Program.Start(BaseAddress);
        }

        public string BaseAddress { get; }

        /// <summary>
        /// Sends body as a POST with the given content type and, when header is non-null, one extra
        /// HTTP header, then returns the whole response body as text. GetResponse throws a
        /// WebException on a non-success status, so a test that reaches its assertions got a
        /// success status.
        /// </summary>
        public string Post(string path, string contentType, string body, string header = null, string value = null)
        {
            var request = (HttpWebRequest)WebRequest.Create(BaseAddress + path);
            request.Method = "POST";
            request.ContentType = contentType;
            if (header != null)
                request.Headers[header] = value;
            using (var writer = new StreamWriter(request.GetRequestStream()))
                writer.Write(body);
            using (var response = request.GetResponse())
                return new StreamReader(response.GetResponseStream()).ReadToEnd();
        }

        public void Dispose()
        {
            foreach (IDisposable host in hosts)
                host.Dispose();
        }
    }

    public class HostTests : IClassFixture<HostFixture>
    {
        /// <summary>
        /// Single-quoted JSON naming the Script method with one parameter: a serialized
        /// GetDataViewArgs for dbo.vwOrders with the OrderId column and no sorts. The scripting
        /// service answers it with an ORDER BY on that first column.
        /// </summary>
        const string ScriptRequest = "{'Session':{},'RequestID':'r1','ServiceName':'SqlDataScriptingService','MethodName':'Script','Params':[{'Name':'dataViewArgs','Value':{'ViewName':'dbo.vwOrders','Columns':[{'Name':'OrderId'}]},'Type':'GalviNor.Core.Data.GetDataViewArgs, GalviNor.Core.Data','SerializedValue':true}],'GenericParams':null,'Args':null,'SerializerType':'GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization'}";

        readonly HostFixture host;

        public HostTests(HostFixture host)
        {
            this.host = host;
        }

        /// <summary>
        /// These endpoints answer with a JSON string whose content is itself the result JSON. The
        /// body is therefore decoded once as a string and then parsed as an object.
        /// </summary>
        static JObject ResultOf(string response)
        {
            return JObject.Parse(JsonConvert.DeserializeObject<string>(response));
        }

        [Fact]
        public void ExecuteCommandStream_RunsTheRegisteredServiceOnAPlainTextPost()
        {
            JObject result = ResultOf(host.Post("WinWebServiceCommand.svc/ExecuteCommandStream", "text/plain", ScriptRequest));

            Assert.Equal(JTokenType.Null, result["Exception"].Type);
            Assert.Equal("r1", (string)result["RequestID"]);
            // The dotted name is bracketed part by part, and with no sort given the first column
            // is sorted ascending. The spacing must match character for character.
            Assert.Equal("SELECT OrderId FROM [dbo].[vwOrders]   ORDER BY OrderId ASC", (string)result["Value"]);
        }

        [Fact]
        public void ExecuteCommandText_RunsTheRegisteredServiceFromJson()
        {
            var args = new GetDataViewArgs { ViewName = "dbo.vwOrders" };
            args.Columns.Add(new DbColumn { Name = "OrderId" });
            var request = new ServiceRequest { ServiceName = "SqlDataScriptingService", MethodName = "Script", Params = new List<Runtime.Parameter> { new Runtime.Parameter { Name = "dataViewArgs", Type = "GalviNor.Core.Data.GetDataViewArgs, GalviNor.Core.Data", Value = args, SerializedValue = true } } };
            // The request is serialized with the project's JsonSerializer and then wrapped as the
            // messageText property by Json.NET, so the body is a JSON object holding the request
            // as a string.
            string body = JsonConvert.SerializeObject(new { messageText = new Serialization.JsonSerializer().Serialize(request) });

            JObject result = ResultOf(host.Post("WinWebServiceCommand.svc/ExecuteCommandText", "application/json", body));

            Assert.StartsWith("SELECT OrderId FROM", (string)result["Value"]);
        }

        [Fact]
        public void ExecuteCommandServiceRequest_TakesTheRequestAsJson()
        {
            // Here messageStream holds the request as a JSON object rather than a string, and it
            // passes Args instead of Params. The response is the result JSON itself, so it is
            // parsed without the string-unwrapping step.
            string body = "{\"messageStream\":{\"ServiceName\":\"SqlDataScriptingService\",\"MethodName\":\"NormalizeObject\",\"Args\":[\"dbo.vwOrders\"]}}";

            JObject result = JObject.Parse(host.Post("WinWebServiceCommand.svc/ExecuteCommandServiceRequest", "application/json", body));

            // NormalizeObject turns "dbo.vwOrders" into a bracketed schema and object name.
            Assert.Equal("[dbo].[vwOrders]", (string)result["Value"]);
        }

        [Fact]
        public void ExecuteCommandStream_HonoursTheSerializerHttpHeader()
        {
            // The Serializer header names a type that does not exist. The test expects that type's
            // name in the result's exception message, returned as an ordinary response rather than
            // an HTTP error.
            JObject result = ResultOf(host.Post("WinWebServiceCommand.svc/ExecuteCommandStream", "text/plain", ScriptRequest, "Serializer", "No.Such.Serializer, NoSuchAssembly"));

            Assert.Contains("No.Such.Serializer", (string)result["Exception"]["Message"]);
        }

        [Fact]
        public void HttpServiceCommandHandler_RunsTheFormsWebMethod()
        {
            // Unlike the .svc endpoints, this handler takes the method name and the request as
            // form fields and returns the result JSON directly, without the string wrapping.
            string response = host.Post("HttpServiceCommandHandler.ashx", "application/x-www-form-urlencoded", "WebMethod=ExecuteCommandText&ServiceRequest=" + ScriptRequest);

            Assert.StartsWith("SELECT OrderId FROM", (string)JObject.Parse(response)["Value"]);

            // The apostrophe in the object name must come through unchanged into the bracketed
            // output.
            response = host.Post("HttpServiceCommandHandler.ashx", "application/x-www-form-urlencoded", "WebMethod=ExecuteCommandText&ServiceRequest={\"ServiceName\":\"SqlDataScriptingService\",\"MethodName\":\"NormalizeObject\",\"Args\":[\"dbo.O'Brien\"]}");
            Assert.Equal("[dbo].[O'Brien]", (string)JObject.Parse(response)["Value"]);
        }

        [Theory]
        [InlineData("NoSuchService", "Script", "Service 'NoSuchService' is not registered.")]
        [InlineData("SqlDataScriptingService", "NoSuchMethod", "NoSuchMethod")]
        [InlineData("SqlDataScriptingService", "Script", "GetDataViewArgs.Sorts require at least one sort column.")]
        public void FailedRequests_ReturnTheExceptionAndTheHostKeepsRunning(string service, string method, string message)
        {
            // Each case sends a GetDataViewArgs with a view name but no columns. In the third case
            // Script has no first column to fall back on for sorting, so it fails its sort check.
            string request = "{'ServiceName':'" + service + "','MethodName':'" + method + "','Params':[{'Name':'a','Value':{'ViewName':'v'},'Type':'GalviNor.Core.Data.GetDataViewArgs, GalviNor.Core.Data','SerializedValue':true}],'Args':null}";

            JObject result = ResultOf(host.Post("WinWebServiceCommand.svc/ExecuteCommandText", "application/json", JsonConvert.SerializeObject(new { messageText = request })));

            Assert.Equal(JTokenType.Null, result["Value"].Type);
            Assert.Contains(message, (string)result["Exception"]["Message"]);
            // A Ping that still answers "true" after the failed request shows that the host keeps
            // serving.
            Assert.Equal("true", host.Post("WinWebServiceCommand.svc/Ping", "application/json", "{}"));
        }

        [Fact]
        public void ServiceClient_ExecutesABinaryRequestAndRaisesExecuted()
        {
            // The client talks to the binary endpoint under /bin and passes Args directly instead
            // of serialized Params.
            var client = new ServiceClient(int.MaxValue, host.BaseAddress + "WinWebServiceCommand.svc/bin");
            ServiceResult raised = null;
            client.Executed += (sender, e) => raised = e.Result;
            var args = new GetDataViewArgs { ViewName = "dbo.vwOrders" };
            args.Columns.Add(new DbColumn { Name = "OrderId" });

            ServiceResult result = client.ExecuteCommand(new ServiceRequest { ServiceName = "SqlDataScriptingService", MethodName = "Script", Args = new List<object> { args } });

            Assert.Null(result.Exception);
            Assert.StartsWith("SELECT OrderId FROM [dbo].[vwOrders]", (string)result.Value);
            // The Executed event must carry the very same result object that the call returned.
            Assert.Same(result, raised);
        }

        [Fact]
        public void ServiceClient_PingAnswersTrueAndRaisesPinged()
        {
            var client = new ServiceClient(int.MaxValue, host.BaseAddress + "WinWebServiceCommand.svc/bin");
            bool? pinged = null;
            client.Pinged += (sender, e) => pinged = e.Result;

            Assert.True(client.Ping());
            Assert.True(pinged);
        }

        [Fact]
        public void ForwarderClient_RunsABinaryRequestOnThisHost()
        {
            // The forwarder operation takes and returns raw bytes. The request is therefore
            // serialized with the binary formatter here, and the reply is deserialized the same
            // way.
            var formatter = new GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter();
            var client = new ForwarderWinWebServiceCommandClient(new BasicHttpBinding(), new EndpointAddress(host.BaseAddress + "ForwarderWinWebServiceCommand.svc"));
            // PairService.Fail throws with the given message; the test expects that exception
            // inside the returned result.
            var request = new ServiceRequest { ServiceName = "PairService", MethodName = "Fail", Args = new List<object> { "printer offline" } };

            var result = (ServiceResult)formatter.Deserialize(client.ExecuteCommandBytes(formatter.Serialize(request)));

            Assert.Equal("printer offline", result.Exception.Message);
        }

        /// <summary>
        /// Opens a channel with binary message encoding over HTTP and adds one SOAP header, in
        /// namespace "gs", for a single ExecuteCommand call. The OperationContextScope is what
        /// attaches the header to that outgoing call.
        /// </summary>
        static byte[] ExecuteWithHeader(string address, string header, string value, byte[] message)
        {
            var binding = new CustomBinding(new BinaryMessageEncodingBindingElement(), new HttpTransportBindingElement());
            var factory = new ChannelFactory<IWebServiceCommand>(binding, new EndpointAddress(address));
            IWebServiceCommand channel = factory.CreateChannel();
            using (new OperationContextScope((IContextChannel)channel))
            {
                OperationContext.Current.OutgoingMessageHeaders.Add(MessageHeader.CreateHeader(header, "gs", value));
                return channel.ExecuteCommand(message);
            }
        }

        [Fact]
        public void ExecuteCommand_WithAnEncoderHeaderTakesAndAnswersJsonText()
        {
            var encoding = new GalviNor.Core.Text.Encoding();

            // With the Encoder header, the message is the encoded text of the JSON request. The
            // answer comes back encoded the same way, so decoding it yields the result JSON.
            byte[] response = ExecuteWithHeader(host.BaseAddress + "WinWebServiceCommand.svc/bin", "Encoder", "GalviNor.Core.Text.Encoding, GalviNor.Core", encoding.Encode(ScriptRequest));

            Assert.StartsWith("SELECT OrderId FROM", (string)JObject.Parse(encoding.Decode(response))["Value"]);
        }

        [Fact]
        public void ExecuteCommand_WithAnUnknownSerializerHeaderAnswersABinaryResultWithTheException()
        {
            // The payload is a single arbitrary byte. The test expects the reply to be a
            // binary-formatted ServiceResult that carries an exception.
            byte[] response = ExecuteWithHeader(host.BaseAddress + "WinWebServiceCommand.svc/bin", "Serializer", "No.Such.Serializer, NoSuchAssembly", new byte[] { 1 });

            var result = (ServiceResult)new GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter().Deserialize(response);
            Assert.NotNull(result.Exception);
        }

        [Fact]
        public void JsonDataView_ServesGridDataThroughTheNamedServices()
        {
            string body = "{\"args\":{\"ViewName\":\"vwOrders\",\"Columns\":[{\"Name\":\"OrderId\"},{\"Name\":\"Customer\"}]}}";

            // Both operations receive the same args, with two columns and no search text.
            JObject grid = JObject.Parse(host.Post("WebServiceJsonDataViewCommand.svc/GetJsonDataView", "application/json", body));
            JObject edi = JObject.Parse(host.Post("WebServiceJsonDataViewCommand.svc/GetEdiDocumentsJsonDataView", "application/json", body));

            Assert.Equal(new[] { "OrderId", "Customer" }, grid["DataView"]["Columns"].ToObject<string[]>());
            // Columns are flattened to their names and rows to plain arrays. The padded "
            // OrderId-0 " from DataViewService is expected trimmed to "OrderId-0".
            Assert.Equal(new[] { "OrderId-0", "Customer-0" }, grid["DataView"]["Rows"][0].ToObject<string[]>());
            Assert.Equal(3, grid["DataView"]["Rows"].Count());
            // The plain grid leaves TotalItems at -1. The EDI call reports 30, which is
            // GetDataViewTotalItems' rows * 10 with 3 rows.
            Assert.Equal(-1, (int)grid["DataView"]["TotalItems"]);
            Assert.Equal(30, (int)edi["DataView"]["TotalItems"]);
        }
    }

    /// <summary>
    /// Test service registered in App.config as JalriNoBaseService and EdiDocumentsBaseService.
    /// </summary>
    public class DataViewService
    {
        /// <summary>
        /// Number of rows that GetDataView produces, and the base of the reported total.
        /// </summary>
        readonly int rows;

        public DataViewService(int rows)
        {
            this.rows = rows;
        }

        /// <summary>
        /// Builds one column per requested column and rows rows. Each cell holds the column name, a
        /// dash and the row index, padded with one space on each side, for example " Customer-2 ".
        /// </summary>
        public DataViewResult GetDataView(GetDataViewArgs args)
        {
            var view = new DataView();
            foreach (DbColumn column in args.Columns)
                view.Columns.Add(new DataViewColumn { Name = column.Name });
            for (int i = 0; i < rows; i++)
            {
                var row = new DataViewRow();
                view.Rows.Add(row);
                foreach (DbColumn column in args.Columns)
                    row[column.Name] = " " + column.Name + "-" + i + " ";
            }
            return new DataViewResult { DataView = view };
        }

        /// <summary>
        /// Reports ten times the row count so that the total differs visibly from the rows
        /// returned; for example, 3 rows give 30.
        /// </summary>
        public int GetDataViewTotalItems(GetDataViewArgs args)
        {
            return rows * 10;
        }
    }
}
