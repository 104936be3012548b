/*
 * Maps a quality issue to the dbo.tblQualityIssues table, keyed by IssueId, with non-null Name and
 * Code columns.
 */
using System;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [DatabaseTable(Schema = "dbo", Name = "tblQualityIssues", PrimaryKey="IssueId")]
        
    public class QualityIssue : BusinessEntity
    {
        [DatabaseColumn(ColumnName = "Name", AllowNullValue = false)]
        public string Name { get; set; }

        /// <summary>
        /// Has no DatabaseColumn attribute, unlike Name and Code.
        /// </summary>
        public QualityIssueType QualityIssueType { get; set; }

        [DatabaseColumn(ColumnName = "Code", AllowNullValue=false)]
        public string Code { get; set; }
    }
}
