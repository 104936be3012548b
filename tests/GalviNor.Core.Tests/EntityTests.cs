/*
 * Tests for the entity helpers: GZip compression round trips, copying properties between business
 * objects, and reporting events to named log recipients. The nested ThinOrder, Order and Invoice
 * types give the copy helpers sources and targets whose property names match but whose types or
 * writability differ. Each test builds its own objects. Only the event test touches shared state,
 * the static EventLogManager.Recipients map.
 */
using System;
using GalviNor.Core.Runtime;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities;
using JalriNo.Infra.Common;
using Xunit;

namespace GalviNor.Core.Tests
{
    public class EntityTests
    {
        public class ThinOrder : BusinessObject
        {
            public int Boxes { get; set; }
            public string Customer { get; set; }
            /// <summary>
            /// Total has no setter, so the copy helpers must skip it. It is computed from Boxes, so
            /// with Boxes 3 the built Order reads 30.
            /// </summary>
            public int Total { get { return Boxes * 10; } }
        }

        public class Order : ThinOrder
        {
            public string Notes { get; set; }
        }

        public class Invoice
        {
            public string Customer { get; set; }
            /// <summary>
            /// Boxes is a string here while ThinOrder.Boxes is an int, so the clone test can check
            /// that a type mismatch leaves the target value untouched.
            /// </summary>
            public string Boxes { get; set; }
            public string Notes { get; set; }
        }

        [Fact]
        public void GZip_RoundTripsText()
        {
            byte[] packed = GZip.CompressContent("ramos de rosas ñ");

            // 0x1f is the first byte of every gzip header, so this checks that the output is a
            // real gzip stream and not just reversible bytes.
            Assert.Equal(0x1f, packed[0]);
            Assert.Equal("ramos de rosas ñ", GZip.UncompressContent(packed));
            Assert.Equal("", GZip.UncompressContent(GZip.CompressContent("")));
            // Null input gives null rather than an empty stream, unlike the empty string on the
            // line above.
            Assert.Null(GZip.CompressContent(null));
        }

        [Fact]
        public void BuildObjectFromBase_CopiesMatchingWritableProperties()
        {
            var thin = new ThinOrder { Id = "7", Boxes = 3, Customer = "Flora", CreationDate = new DateTimeOffset(2024, 1, 2, 0, 0, 0, TimeSpan.Zero) };

            // Both the non-generic and the generic overload are checked. Id and CreationDate are
            // declared on the base type, so inherited properties must be copied too.
            var order = (Order)BusinessObject.BuildObjectFromBase(thin, typeof(Order));
            var order2 = RuntimeObject.BuildObjectFromBase<Order>(thin);

            Assert.Equal("Flora", order.Customer);
            Assert.Equal(thin.CreationDate, order.CreationDate);
            Assert.Equal(30, order.Total);
            Assert.Equal(3, order2.Boxes);
            Assert.Equal("7", order2.Id);
        }

        [Fact]
        public void CloneObject_SkipsMismatchedTypesAndKeepsOtherTargetValues()
        {
            var invoice = new Invoice { Boxes = "99", Notes = "keep" };

            // Customer types match and are copied. Boxes is int on the source but string on the
            // target, so it is skipped, and Notes has no source property at all.
            BusinessObject.CloneObject(new ThinOrder { Boxes = 3, Customer = "Flora" }, invoice);

            Assert.Equal("Flora", invoice.Customer);
            Assert.Equal("99", invoice.Boxes);
            Assert.Equal("keep", invoice.Notes);
        }

        [Fact]
        public void EventLogManager_ReportsToNamedRecipientAndIgnoresUnknownOnes()
        {
            var recipient = new EventLogRecipient();
            EventLog logged = null;
            recipient.EventLogged += (sender, e) => logged = e.EventLog;
            // Recipients is static, so this registration stays for later tests in the same
            // process. The key must match the name passed to Report.
            EventLogManager.Recipients["shipping"] = recipient;

            EventLogManager.Report("shipping", EventLogType.Warning, "late truck", "AWB 7");
            // Reporting to an unregistered name must not throw and must not reach the shipping
            // recipient, which is why exactly one log is expected below.
            EventLogManager.Report("nobody", EventLogType.Error, "lost", null);

            Assert.Single(recipient.EventLogs);
            Assert.Same(recipient.EventLogs[0], logged);
            Assert.Equal(EventLogType.Warning, logged.Type);
            Assert.Equal("AWB 7", logged.Detail);
        }
    }
}
