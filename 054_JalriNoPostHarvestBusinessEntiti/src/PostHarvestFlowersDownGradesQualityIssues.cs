/*
 * Records how many stems of one post-harvest downgrade fall under one quality issue. Attributes
 * name table dbo.tblPostHarvestFlowerDowngradesQualityIssues with primary key
 * PostHarvestFlowerDowngradeQualityIssueId, marked PrimaryKeyAuto, and every column sets
 * AllowNullValue to false. PostHarvestFlowersDowngrade holds these rows in
 * PostHarvestFlowersDownGradesQualityIssuesLines and joins them through
 * PostHarvestFlowerDowngradeId.
 */
using System;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core;
using GalviNor.Core.Data;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.General.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using System.Runtime.Serialization;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [DataContract]
    [DatabaseTable(Schema = "dbo", Name = "tblPostHarvestFlowerDowngradesQualityIssues",
        PrimaryKey = "PostHarvestFlowerDowngradeQualityIssueId", PrimaryKeyAuto = true)]
    [ScriptService]

    public class PostHarvestFlowersDownGradesQualityIssues : BusinessEntity
    {

        [DataMember]
        [DatabaseColumn(ColumnName = "PostHarvestFlowerDowngradeId", AllowNullValue = false)]
        public int PostHarvestFlowerDowngradeId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "QualityIssueId", AllowNullValue = false)]
        public int QualityIssueId { get; set; }

        /// <summary>
        /// Counts only the stems for this one issue, so a downgrade with two issues has two rows,
        /// each with its own Stems.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "Stems", AllowNullValue = false)]
        public int Stems { get; set; }

       
    }
}
