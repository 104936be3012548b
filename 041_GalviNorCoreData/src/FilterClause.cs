/*
 * ColumnFiltersScripts writes the enum name as the keyword that opens a filter block, so the
 * upper-case names matter.
 */
namespace GalviNor.Core.Data
{
    public enum FilterClause
    {
        WHERE = 0,
        HAVING = 1
    }
}
