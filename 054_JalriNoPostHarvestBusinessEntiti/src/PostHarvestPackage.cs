/*
 * Holds a package code and a name in a plain class with no base type or column attributes.
 */
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [ScriptService]
    public class PostHarvestPackage
    {
        public string Code	{get;set;}
        public string Name  {get;set;}        
    }
}
