using System;
using JalriNo.Common.BusinessEntities;
using JalriNo.Integration.BusinessEntities;
using Xunit;

namespace JalriNo.Integration.Tests
{
    public class SalesIntegratorTests
    {
        [Fact]
        public void OrderApi_RejectsAllButTheConfiguredCredentialsBeforeReachingTheDatabase()
        {
            var integrator = new JalriNoSalesIntegrator("Data Source=127.0.0.1,1;Initial Catalog=JalriNo;Connect Timeout=1");
            var stranger = new SystemUser { UserName = "sync_user", Password = "guess" };

            foreach (Func<Request, Response> call in new Func<Request, Response>[] { integrator.CreateSaleOrder, integrator.UpdateSaleOrder, integrator.CancelSaleOrderLines, integrator.GetOrder })
            {
                foreach (SystemUser user in new[] { stranger, null })
                {
                    Response response = call(new Request { User = user, Content = new Order() });

                    Assert.False(response.Succeeded);
                    EventLogItem item = Assert.Single(response.EventItems);
                    Assert.Equal(EventLogType.Warning, item.EventType);
                    Assert.Equal("Security", item.Category);
                    Assert.Equal("Invalid User Credentials.", item.Message);
                }
            }

            // The pair in App.config's syncUserName and syncUserPassword gets past the check.
            Response accepted = integrator.CreateSaleOrder(new Request { User = new SystemUser { UserName = "sync_user", Password = "rotated" } });
            Assert.Equal("Content type is not valid for this action.", Assert.Single(accepted.EventItems).Message);
        }
    }
}
