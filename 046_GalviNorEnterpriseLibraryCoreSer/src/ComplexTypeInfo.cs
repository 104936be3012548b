/*
 * Adds ObjRefId to the base entry; unlike the inherited fields, it starts at -1 rather than 0.
 */
namespace GalviNor.EnterpriseLibrary.Core.Serialization
{
    public class ComplexTypeInfo : BaseTypeInfo
    {
        public int ObjRefId
        {
            get { return objRefId; }
            set { objRefId = value; }
        }
        private int objRefId = -1;
    }
}
