/*
 * Header of an output order: reference, optional customer and employee, order type, output and
 * creation dates, void date and user, and currency code, with its OutputOrderLine rows and
 * OutputOrderAdjustments. Neither list is initialized here, so both are null until assigned.
 */
using System;
using System.Collections.Generic;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.General.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    public class OutputOrder : BusinessEntity
    {
        public string Reference { get; set; }
        public int? CustomerId { get; set; }
        public int? EmployeeId { get; set; }
        public int OutputOrderTypeId { get; set; }
        public DateTime OutputDate { get; set; }
        public DateTime DateCreated { get; set; }
        /// <summary>
        /// Non-nullable, so an order never voided still holds a value, by default
        /// DateTime.MinValue.
        /// </summary>
        public DateTime DateVoided { get; set; }
        public string VoidedBy { get; set; }

        public string CurrencyCode { get; set; }

        public List<OutputOrderLine> OutputOrderLines { get; set; }
        public List<OutputOrderAdjustments> OutputOrderAdjustments { get; set; }
    }
}
