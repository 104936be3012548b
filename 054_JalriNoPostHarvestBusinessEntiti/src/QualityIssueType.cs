/*
 * Names a category of quality issue, with no table or column attributes.
 */
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    public class QualityIssueType : BusinessEntity
    {
        public string Name { get; set; }
    }
}
