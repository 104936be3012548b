using System;
using System.Collections.Generic;
using IxbeRa.JalreRia.Products.BusinessEntities;
using IxbeRa.JalreRia.Sales.BusinessEntities;
using Xunit;
using BinaryFormatter = GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter;

namespace JalriNo.Entities.CSharp.Tests
{
    // 093 reads the JalreRia orders from the "GSBDUService".GetOrders service through the binary
    // service client, and then branches on the box structure, units and hardgood types.
    public class JalreRiaOrderTransferTests
    {
        [Fact]
        public void OrdersKeepTheirBoxStructureThroughTheServiceBinaryFormat()
        {
            var product = new Product { SequenceNumber = "1", UnitsPerBox = 12, UnitOfMeasure = ProductUnitOfMeasure.Bunches };
            product.Flowers.Add(new FlowerComponent { FlowerCode = "RO", StemsPerBunch = 10, Weight = 1.5m });
            product.Hardgoods.Add(new HardgoodComponent { Type = HardgoodType.UPCLabel, Code = "L1", Quantity = 1 });
            var box = new ProductBox { StructureType = ProductStructureType.Bridezo, FlowerCode = "BQ", UnitsPerBox = 12 };
            box.Products.Add(product);
            var order = new Order
            {
                CustomerCode = "IMP", OrderType = OrderType.StandingOrder, OrderNumber = "1234", ShippingDate = new DateTime(2024, 3, 15),
                Lines = new List<OrderLine> { new OrderLine { LineNumber = "2", Boxes = 3, PricePerUnit = 0.5m, Product = box } }
            };

            var bytes = new BinaryFormatter().Serialize(new List<Order> { order });
            var back = (List<Order>)new BinaryFormatter().Deserialize(bytes);

            Assert.Equal(OrderType.StandingOrder, back[0].OrderType);
            var line = back[0].Lines[0];
            Assert.Equal(0.5m, line.PricePerUnit);
            Assert.Equal(ProductStructureType.Bridezo, line.Product.StructureType);
            Assert.Equal(ProductUnitOfMeasure.Bunches, line.Product.Products[0].UnitOfMeasure);
            Assert.Equal(1.5m, line.Product.Products[0].Flowers[0].Weight);
            Assert.Equal(HardgoodType.UPCLabel, line.Product.Products[0].Hardgoods[0].Type);
        }
    }
}
