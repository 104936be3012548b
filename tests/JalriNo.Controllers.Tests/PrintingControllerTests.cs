using JalriNo.Printing.Controller;
using Xunit;

namespace JalriNo.Controllers.Tests
{
    public class PrintingControllerTests
    {
        [Fact]
        public void RemotePrintWithoutAForwarderReportsTheErrorInsteadOfThrowing()
        {
            // This test project's config names no ForwarderWinWebServiceCommand endpoint, so creating the client fails.
            var controller = new PrintingController("C1", "Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=True");

            string result = controller.PrintRemoteServiceRequest("Zebra1", "^XA^XZ");

            Assert.StartsWith("Error:", result);
        }
    }
}
