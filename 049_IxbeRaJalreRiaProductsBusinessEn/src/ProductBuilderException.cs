/*
 * Exception for product-building failures that can carry the product and flower codes involved;
 * both start as empty strings rather than null.
 */
using System;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    public class ProductBuilderException : Exception
    {
        public ProductBuilderException(string message)
            : base(message)
        {
            this.FlowerCode = "";
            this.ProductCode = "";
        }

        public string ProductCode { get; set; }

        public string FlowerCode { get; set; }
    }
}
