/*
 * Contract for dialect-specific SQL builders: a default schema, identifier quoting and splitting,
 * full view and scalar queries, and the pieces those queries are built from, namely column
 * expressions, select lists, filter clauses and sort clauses. DataScripting implements every
 * member, and its subclasses pick the delimiters.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Data.Scripting
{
    public interface IDataScripting
    {
        string Schema 
        { 
            get; 
            set; 
        }

        string[] SplitObjectParts(string objectFullName);

        string NormalizeObject(string objectName);

        string NormalizeObject(string schema, string objectName);

        string Script(GetDataViewArgs dataViewArgs);

        string Script(string schema, GetDataViewArgs dataViewArgs);

        string Script(GetDataScalarArgs dataScalarArgs);

        string Script(string schema, GetDataScalarArgs dataScalarArgs);

        string ColumnScript(IDbColumn column);

        /// <summary>
        /// Fills both outputs together: the select list, and the GROUP BY list taken from GroupBy
        /// columns, each without a trailing comma.
        /// </summary>
        void SelectScript(List<DbColumn> columns, out string selectScript, out string groupingScript);

        string ColumnFilterScript(DbColumnFilter columnFilter);

        string ColumnFiltersScripts(List<DbColumnFilterGroup> columnFilterGroups, FilterClause filterClause);
        
        string ColumnSortsScript(List<DbColumnSort> columnSorts);

    }
}
