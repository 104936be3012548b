/*
 * Links an order line product to a production order batch line and records the quantity assigned,
 * the quantity produced, the quantity per container, and the created and modified stamps. Each
 * property has DataMember and a DatabaseColumn attribute naming its column, but the class has no
 * DatabaseTable attribute. ProductionOrderBatchLine keeps a list of these in productionProducts.
 */
namespace JalriNo.PostHarvest.BusinessEntities
{
    #region Using Declarations

    using System;
    using System.Runtime.Serialization;
    using System.Web.Script.Services;

    using GalviNor.Core.Data;

    using JalriNo.Common.BusinessEntities;

    #endregion

    [ScriptService]
    public class OrderLinesProductionProduct : BusinessEntity
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "OrderLineProductId", AllowNullValue = false)]
        public int OrderLineProductId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "ProductionOrderBatchLineId", AllowNullValue = false)]
        public int ProductionOrderBatchLineId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "QuantityAssigned", AllowNullValue = false)]
        public int QuantityAssigned { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "QuantityProduced", AllowNullValue = false)]
        public int QuantityProduced { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = false)]
        public DateTime DateCreated { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateModified", AllowNullValue = true)]
        public DateTime? DateModified { get; set; }

        /// <summary>
        /// ModifiedDate is a string column kept alongside the DateTime? DateModified above, and the
        /// two are set independently.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "ModifiedDate", AllowNullValue = true)]
        public string ModifiedDate { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "QuantityPerContainer", AllowNullValue = false)]
        public int QuantityPerContainer { get; set; }

    }
}
