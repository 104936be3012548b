using System.Collections.Generic;
using System.Data;
using JalriNo.BusinessEntities;
using JalriNo.Customers.Controller;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Production.Controller;
using JalriNo.Products.BusinessEntities;
using JalriNo.Products.Controller;
using JalriNo.Sales.Controller;
using Xunit;

namespace JalriNo.Controllers.Tests
{
    public class WorkOrderDocumentTests
    {
        // The controllers read SQL Server; these give the documents the given orders instead.
        class GivenSales : SalesController
        {
            public GivenSales() : base("") { }
            public override ThinSaleOrder GetThinSaleOrder(int orderId)
            {
                var order = new ThinSaleOrder { Id = orderId, PONumber = "PO-77", Comments = "Fragile", Customer = new ThinCustomer() };
                order.Customer.Name = "Blooms & Co";
                return order;
            }
        }

        class GivenProducts : ProductsController
        {
            public GivenProducts() : base("") { }
            public override List<ThinRecipeComponent> GetRecipeComponents(int recipeId, bool isCombo)
            {
                var component = new ThinRecipeComponent();
                var flower = new ThinFlowerComponent { Quantity = 12 };
                flower.Flower.Type.Name = "Rose";
                flower.Flower.Grade.Name = "50cm";
                flower.Flower.Color.Name = "Red";
                component.Recipe.FlowerRecipe.FlowerComponents.Add(flower);
                var hardgood = new ThinHardgoodComponent { Quantity = 2.5m };
                hardgood.Hardgood.Name = "Sleeve";
                component.Recipe.HardgoodRecipe.HardgoodComponents.Add(hardgood);
                return new List<ThinRecipeComponent> { component };
            }
        }

        static ProductionWorkOrder GivenWorkOrder()
        {
            var workOrder = new ProductionWorkOrder { Id = 42, NumberOfEmployees = 3, BoxesToProduce = 5 };
            workOrder.EstimatedDateAssignment = new System.DateTime(2024, 3, 7, 8, 30, 0);
            workOrder.MainTask.Name = "Bouquets";
            var line = new ProductionWorkOrderLine { BoxesToProduce = 5, PaymentAmount = 1234.5m, SaleOrderLine = new ThinSaleOrderLine() };
            line.SaleOrderLine.Product = new ThinProduct();
            line.SaleOrderLine.UPCBox = new UPCLabel { Number = "0123456789012", PullDate = "03/14", RetailPrice = "9.99" };
            line.SaleOrderLine.OrderId = 9001;
            line.SaleOrderLine.Pack = 12;
            line.SaleOrderLine.BoxCode = "QB";
            line.SaleOrderLine.ProductName = "Spring Bouquet";
            line.SaleOrderLine.SKU = "S1";
            line.SaleOrderLine.VendorCode = "V9";
            line.SaleOrderLine.Product.Id = 123;
            line.SaleOrderLine.Product.ProductType.Code = "BQ";
            line.SaleOrderLine.Product.Specifications = "Cut stems\n\nAdd food";
            workOrder.Lines.Add(line);
            return workOrder;
        }

        [Fact]
        public void BaseDocumentRendersOrderBarcodeAndRecipeSummaries()
        {
            var document = new BaseWorkOrderDocument { SalesController = new GivenSales(), ProductsController = new GivenProducts(), CustomersController = new CustomersController("") };

            string html = document.GetHTMLWorkOrderDocument(GivenWorkOrder(), true);

            Assert.Contains("<img src='data:image", html);
            Assert.Contains("<div>000042</div>", html);
            Assert.Contains("Page No.1 of 1", html);
            Assert.DoesNotContain("<CountPages>", html);
            Assert.Contains("Blooms &amp; Co", html);
            Assert.Contains("BQ-00123", html);
            Assert.Contains("0000009001", html);
            Assert.Contains("01 - Cut stems<br />02 - Add food", html);
            Assert.Contains("Rose 50cm Red", html);
            Assert.Contains("<b>Total Stems</b></td><td align='center' ><b>12</b>", html);
            Assert.Contains("Sleeve", html);
            Assert.Contains("<b>Total Hardgoods</b></td><td align='center'><b>2.5</b>", html);
        }

        [Fact]
        public void BaseDocumentHidesPaymentWhenNotAskedFor()
        {
            var document = new BaseWorkOrderDocument { SalesController = new GivenSales(), ProductsController = new GivenProducts(), CustomersController = new CustomersController("") };

            string html = document.GetHTMLWorkOrderDocument(GivenWorkOrder(), false);

            Assert.Contains("<td class='title'>Payment</td><td>-</td>", html);
            Assert.DoesNotContain(1234.5m.ToString("$#,###,###,###0.00"), html);
        }

        [Fact]
        public void GeneralDocumentBreaksPagesBetweenLineTables()
        {
            var workOrder = GivenWorkOrder();
            for (int i = 1; i < 45; i++)
                workOrder.Lines.Add(workOrder.Lines[0]);
            var document = new GeneralWorkOrderDocument { SalesController = new GivenSales() };

            string html = document.GetHTMLWorkOrderDocument(workOrder, false);

            Assert.Contains("</table><div style='page-break-after:always'>", html);
            Assert.Contains("<b>Page No.</b> 2 of 2", html);
        }
    }
}
