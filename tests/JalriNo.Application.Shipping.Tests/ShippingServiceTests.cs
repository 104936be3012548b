/*
 * Tests for the shipping service's conversion of shipment proposals to the LE proposal format and
 * for its calls to the LE web service. The second test starts a local HttpListener that answers
 * every request with a JSON envelope and records each request body. The test then checks which
 * proposals went to the propose call and which to the edit call. It passes only if the service's
 * LE endpoint points at the listener's prefix.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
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

            // Item is zero-padded to three digits: 7 gives 007, 45 gives 045, and 123 stays 123.
            Assert.Equal(new[] { "007", "045", "123" }, toLE.ConvertAll(p => p.Item));
            // GlobalId becomes Id, RequestedDate becomes FlightDate and OrderNumber becomes
            // PONumber. UC is trimmed, so " C01 " becomes C01.
            Assert.Equal(globalId, toLE[0].Id);
            Assert.Equal(12, toLE[0].Boxes);
            Assert.Equal(requested, toLE[0].FlightDate);
            Assert.Equal("C01", toLE[0].UC);
            Assert.Equal("F02", toLE[0].UP);
            Assert.Equal("PO-77", toLE[0].PONumber);
        }

        [Fact]
        public void AccessToLEProposesTheNewOrdersAndEditsTheEditedOnes()
        {
            // edited has a GlobalId and RequestStatus 4, and the test expects it only in the edit
            // call. added has neither and is expected only in the propose call.
            var edited = new ShipmentProposal { GlobalId = Guid.NewGuid(), RequestStatus = 4, UC = "C01", OrderNumber = "PO-1", Item = 1 };
            var added = new ShipmentProposal { UC = "C01", OrderNumber = "PO-2", Item = 2 };
            var bodies = new List<string>();
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:38334/");
            listener.Start();
            Task.Run(() =>
            {
                while (true)
                {
                    HttpListenerContext c;
                    // Closing the listener in the finally block makes GetContext throw, which ends
                    // this loop.
                    try { c = listener.GetContext(); } catch (Exception) { return; }
                    string body = new StreamReader(c.Request.InputStream).ReadToEnd();
                    lock (bodies) bodies.Add(body);
                    // the LE service answers the login with a token, a lock with true, a proposal with its saved proposals
                    string value = body.Contains("'Login'") ? "'tok'" : body.Contains("LockProposal'") ? "true"
                        : "[{'Id':'" + (body.Contains("PO-1") ? edited.GlobalId.Value : Guid.NewGuid()) + "','Item':'001','PONumber':'PO','UC':'C01','UP':'F02','Boxes':1,'FlightDate':null}]";
                    // The reply puts a single-quoted object holding Value and Exception inside the
                    // string property d. The service must unwrap both layers.
                    byte[] reply = Encoding.UTF8.GetBytes("{\"d\":\"{'Value':" + value + ",'Exception':null}\"}");
                    c.Response.OutputStream.Write(reply, 0, reply.Length);
                    c.Response.Close();
                }
            });
            try
            {
                // Each propose or edit reply holds one saved proposal, so two calls give a result
                // count of 2.
                List<ProposalLE> result = new ShippingService("JalriNoCentral").AccessToLE(new List<ShipmentProposal> { edited, added });

                string proposed = bodies.Single(b => b.Contains("'ProposeOrders'")), edits = bodies.Single(b => b.Contains("'EditProposeOrders'"));
                Assert.Contains("PO-2", proposed);
                Assert.DoesNotContain("PO-1", proposed);
                Assert.Contains("PO-1", edits);
                Assert.DoesNotContain("PO-2", edits);
                Assert.Equal(2, result.Count);
            }
            finally
            {
                listener.Close();
            }
        }
    }
}
