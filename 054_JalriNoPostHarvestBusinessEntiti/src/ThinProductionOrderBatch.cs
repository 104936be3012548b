/*
 * Holds the scalar columns of a production order batch: an optional employee id, planned and
 * created dates, a modification date and user, and an IsBuiltIn flag. Each property has DataMember
 * and a DatabaseColumn attribute, but the class has no DatabaseTable attribute.
 * ProductionOrderBatch derives from it and adds the line list.
 */
using System;
using System.Runtime.Serialization;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [ScriptService]
    public class ThinProductionOrderBatch : BusinessEntity
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "EmployeeId", AllowNullValue = true)]
        public short? EmployeeId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DatePlanned", AllowNullValue = false)]
        public DateTime DatePlanned { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = false)]
        public DateTime DateCreated { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateModified", AllowNullValue = true)]
        public DateTime? DateModified { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "ModifiedBy", AllowNullValue = true)]
        public string ModifiedBy { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "IsBuiltIn", AllowNullValue = false)]
        public bool IsBuiltIn { get; set; }
    }
}
