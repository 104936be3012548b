using System;
using System.Collections.Generic;
using JalriNo.Application.Shipping;
using JalriNo.Domain.Shipping.Entities;
using Xunit;

namespace JalriNo.Application.Shipping.Tests
{
    public class ShippingServiceTests
    {
        [Fact]
        public void ProposalsForLEPadTheItemToThreeDigits()
        {
            var service = new ShippingService("JalriNoCentral");
            var globalId = Guid.NewGuid();
            var requested = new DateTime(2026, 3, 14);
            var proposals = new List<ShipmentProposal>
            {
                new ShipmentProposal { GlobalId = globalId, Boxes = 12, RequestedDate = requested, UC = " C01 ", UP = "F02", OrderNumber = "PO-77", Item = 7 },
                new ShipmentProposal { UC = "C01", Item = 45 },
                new ShipmentProposal { UC = "C01", Item = 123 },
            };

            List<ProposalLE> toLE = service.ShipmentProposalToLE(proposals);

            Assert.Equal(new[] { "007", "045", "123" }, toLE.ConvertAll(p => p.Item));
            Assert.Equal(globalId, toLE[0].Id);
            Assert.Equal(12, toLE[0].Boxes);
            Assert.Equal(requested, toLE[0].FlightDate);
            Assert.Equal("C01", toLE[0].UC);
            Assert.Equal("F02", toLE[0].UP);
            Assert.Equal("PO-77", toLE[0].PONumber);
        }
    }
}
