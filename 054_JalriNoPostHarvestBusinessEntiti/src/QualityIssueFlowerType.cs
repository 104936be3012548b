/*
 * Links a quality issue to a flower type id in dbo.tblQualityIssuesFlowerTypes, keyed by
 * QualityIssuesFlowerTypeId.
 */
using System;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;
using JalriNo.PostHarvest.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [DatabaseTable(Schema = "dbo", Name = "tblQualityIssuesFlowerTypes", PrimaryKey = "QualityIssuesFlowerTypeId")]

    public class QualityIssueFlowerType : BusinessEntity
    {
        /// <summary>
        /// Held as a whole QualityIssue object and, unlike FlowerTypeId, given no DatabaseColumn
        /// attribute.
        /// </summary>
        public QualityIssue QualityIssue { get; set; }

        [DatabaseColumn(ColumnName = "FlowerTypeId", AllowNullValue=false)]
        public int FlowerTypeId { get; set; }
    }
}
