using System;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Description;
using IxbeRa.JalreRia.Flowers.Services;
using IxbeRa.JalreRia.Flowers.ServicesClient;
using Xunit;

namespace JalriNo.Integration.Tests
{
    public class FlowerServiceTests
    {
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public void Client_ReachesTheHostedFlowerServiceOperationsThatMatch()
        {
            var address = new Uri("http://127.0.0.1:" + FreePort() + "/FlowerService.svc");
            var host = new ServiceHost(typeof(IFlowerService), address);
            host.AddServiceEndpoint(typeof(IxbeRa.JalreRia.Flowers.Services.IIFlowerService), new BasicHttpBinding(), "");
            host.Description.Behaviors.Find<ServiceDebugBehavior>().IncludeExceptionDetailInFaults = true;
            host.Open();
            try
            {
                var client = new IFlowerServiceClient(new BasicHttpBinding(), new EndpointAddress(address));
                // The operation runs on the server and fails only where it opens the database,
                // so its fault carries the SQL client's error, not a contract mismatch.
                foreach (Action call in new Action[] { () => client.GetFlowerTypes(), () => client.GetFlowerColors(), () => client.GetFlowerGrades() })
                {
                    var fault = Assert.Throws<FaultException<ExceptionDetail>>(call);
                    Assert.Contains("Sql", fault.Detail.StackTrace + fault.Detail.Type + (fault.Detail.InnerException == null ? "" : fault.Detail.InnerException.Type));
                    client.Abort();
                    client = new IFlowerServiceClient(new BasicHttpBinding(), new EndpointAddress(address));
                }
            }
            finally
            {
                host.Abort();
            }
        }
    }
}
