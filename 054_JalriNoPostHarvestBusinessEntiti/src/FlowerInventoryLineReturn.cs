/*
 * Holds one line of a flower inventory return: box and product codes, box counts (total, printed,
 * received, to print), a planned return date, comments, an optional length and a list of products
 * in the line.
 */
using System;
using System.Collections.Generic;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    public class FlowerInventoryLineReturn : BusinessEntity
    {

        public FlowerInventoryLineReturn()
        {
            // Set to the local current time through DateTime.Now, so a new line starts dated now
            // and not at DateTime.MinValue.
            PlannedReturnDate = DateTime.Now;
        }
        public int FlowerInventoryReturnTypeId { get; set; }   
        public string BoxCode { get; set; }
        public DateTime PlannedReturnDate { get; set; }  
        public string ProductCode { get; set; }    
        public string ProductName { get; set; }
        public int Boxes { get; set; }
        public int BoxesPrinted { get; set; }  
        public int BoxesReceived { get; set; }
        public int ToPrint { get; set; }  
        public List<FlowerInventoryLineReturnProduct> FlowersInventoryLineReturnsProducts { get; set; }
        public string Comments { get; set; }
        public int? Length { get; set; }
    }
}
