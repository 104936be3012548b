/*
 * Adds an untyped Value to the base entry, so value types stored there are boxed.
 */
namespace GalviNor.EnterpriseLibrary.Core.Serialization
{
    public class ValueTypeInfo : BaseTypeInfo
    {
        private object value;

        public object Value
        {
            get { return this.value; }
            // The setter's implicit parameter named value hides the field, so the field must be
            // reached through this.
            set { this.value = value; }
        }
    }
}
