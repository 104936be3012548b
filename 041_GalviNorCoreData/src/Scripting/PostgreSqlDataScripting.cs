/*
 * Configures the shared builder with double-quote identifiers and NormalizedColumn set to true, so
 * column and sort names are split on dots and quoted instead of checked against the identifier
 * pattern; "a.b" becomes "a"."b". The implicit base constructor runs first, and these assignments
 * then override its bracket settings.
 */
namespace GalviNor.Core.Data.Scripting
{
    public class PostgreSqlDataScripting : DataScripting, IDataScripting
    {
        public PostgreSqlDataScripting()
        {
            Schema = null;
            ObjectStart = "\"";
            ObjectEnd = "\"";
            ObjectSpliter = ".";
            SentenceEnd = ";";
            ScriptEnter = "GO";
            NormalizedColumn = true;
        }

        public PostgreSqlDataScripting(string schema)
        {
            Schema = schema;
            ObjectStart = "\"";
            ObjectEnd = "\"";
            ObjectSpliter = ".";
            SentenceEnd = ";";
            ScriptEnter = "GO";
            NormalizedColumn = true;
        }
    }
}
