using System;
using System.IO;
using System.Runtime.Serialization;
using JalriNo.Common.BusinessEntities;
using JalriNo.Integration.BusinessEntities;
using Xunit;

namespace JalriNo.Entities.CSharp.Tests
{
    // The order API (019) takes a Request and answers a Response whose Content is declared as object;
    // the KnownType list is what lets an Order travel in it.
    public class IntegrationMessageTests
    {
        static T RoundTrip<T>(T value)
        {
            var serializer = new DataContractSerializer(typeof(T));
            using (var stream = new MemoryStream())
            {
                serializer.WriteObject(stream, value);
                stream.Position = 0;
                return (T)serializer.ReadObject(stream);
            }
        }

        [Fact]
        public void RequestAndResponseCarryAnOrderAsContent()
        {
            var order = new Order { OrderNumber = "PO-77", Customer = new BusinessUnit { Code = "C1", Name = "Store" } };
            order.DateTimeReferences.Add(new DateTimeReference { Type = DateTimeReferenceType.DeliveryDate, Date = new DateTime(2024, 3, 15) });
            var line = new OrderLine { LineNumber = 2, QuantityOrdered = 4, UnitPrice = 1.25m };
            line.Identifiers.Add(new ProductIdentifier { Type = ProductIdentifierType.Upc, Value = "036000291452" });
            line.References.Add(new ProductReference { Type = ProductReferenceType.PullDate, Value = "0320" });
            line.DestinationQuantities.Add(new DestinationQuantity { DestinationLocation = new BusinessUnit { Code = "S9" }, Quantity = 4 });
            order.Lines.Add(line);

            var request = RoundTrip(new Request { User = new SystemUser { UserName = "u", Password = "p" }, Content = order });
            var sent = Assert.IsType<Order>(request.Content);
            Assert.Equal("PO-77", sent.OrderNumber);
            Assert.Equal(DateTimeReferenceType.DeliveryDate, sent.DateTimeReferences[0].Type);
            Assert.Equal(ProductIdentifierType.Upc, sent.Lines[0].Identifiers[0].Type);
            Assert.Equal(UnitOfMeasure.Bunch, sent.Lines[0].UnitOfMeasure);
            Assert.Equal("S9", sent.Lines[0].DestinationQuantities[0].DestinationLocation.Code);

            var response = new Response { Succeeded = true, Content = new OrderLineCancellationRequest { OrderNumber = "PO-77", LineNumber = 2 } };
            response.EventItems.Add(new EventLogItem { EventType = EventLogType.Error, Message = "Line 3 not found" });
            var answer = RoundTrip(response);
            Assert.True(answer.Succeeded);
            Assert.Equal(2, Assert.IsType<OrderLineCancellationRequest>(answer.Content).LineNumber);
            Assert.Equal("Line 3 not found", answer.EventItems[0].Message);
            Assert.Equal(EventLogType.Error, answer.EventItems[0].EventType);
        }
    }
}
