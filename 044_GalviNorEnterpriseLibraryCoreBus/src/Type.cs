/*
 * Named type entity; its name hides System.Type for code in this namespace.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    using System;

    public class Type : BusinessObject
    {

        private string name;
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
    }
}
