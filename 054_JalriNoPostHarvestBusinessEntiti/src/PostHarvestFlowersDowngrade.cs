/*
 * Records a post-harvest downgrade: on a date, a number of stems from an optional block, with a
 * sample size, an optional employee and a list of per-quality-issue stem counts. Attributes name
 * table dbo.tblPostHarvestFlowersDowngrade with key PostHarvestFlowerDowngradeId, marked
 * PrimaryKeyAuto. The constructor fills the issue list and the FlowerVariety, FlowerType and
 * CalendarWeek objects with new empty instances and sets RepeatRegister to false. Callers can
 * therefore add issue lines or read nested members on a new instance without null checks.
 */
using System;
using System.Collections.Generic;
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
    [DatabaseTable(Schema = "dbo", Name = "tblPostHarvestFlowersDowngrade",
        PrimaryKey = "PostHarvestFlowerDowngradeId", PrimaryKeyAuto = true)]
    [ScriptService]
    public class PostHarvestFlowersDowngrade : BusinessEntity
    {
        public PostHarvestFlowersDowngrade()
        {
            PostHarvestFlowersDownGradesQualityIssuesLines = new List<PostHarvestFlowersDownGradesQualityIssues>();
            FlowerVariety = new FlowerVariety();
            FlowerType = new FlowerType();
            CalendarWeek = new CalendarWeek();
            RepeatRegister = false;
        }

        /// <summary>
        /// These three objects, the issue list and RepeatRegister carry no DatabaseColumn
        /// attribute, unlike the scalar properties that follow.
        /// </summary>
        public FlowerVariety FlowerVariety { get; set; }
        public FlowerType FlowerType { get; set; }
        public CalendarWeek CalendarWeek { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "FarmHarvestBlockId", AllowNullValue = true)]
        public int? FarmHarvestBlockId { get; set; }
        
        [DataMember]
        [DatabaseColumn(ColumnName = "BlockCode", AllowNullValue = true)]
        public string BlockCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DowngradeDate", AllowNullValue = false)]
        public DateTime DowngradeDate { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Stems", AllowNullValue = false)]
        public int Stems { get; set; }

        /// <summary>
        /// A required count kept separately from Stems, and nothing in this class relates the two
        /// values.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "SampleStems", AllowNullValue = false)]
        public int SampleStems { get; set; }

        public List<PostHarvestFlowersDownGradesQualityIssues> PostHarvestFlowersDownGradesQualityIssuesLines { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DowngradeEmployeeId", AllowNullValue = true)]
        public int? DowngradeEmployeeId { get; set; }
        [DataMember]
        [DatabaseColumn(ColumnName = "DowngradeEmployeeTable", AllowNullValue = true)]
        public int? DowngradeEmployeeTable { get; set; }

        public bool RepeatRegister { get; set; }
    }
}
