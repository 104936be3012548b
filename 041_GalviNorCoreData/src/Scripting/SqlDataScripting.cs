/*
 * Uses the base defaults: bracket delimiters, a dot separator, no schema and unnormalized columns.
 */
namespace GalviNor.Core.Data.Scripting
{
    public class SqlDataScripting : DataScripting, IDataScripting
    {
        public SqlDataScripting() : base()
        {
            
        }
    }
}
