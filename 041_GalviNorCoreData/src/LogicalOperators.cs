/*
 * ColumnFiltersScripts writes the ToString output, And or Or, straight into the SQL between
 * filters and groups.
 */
namespace GalviNor.Core.Data
{
    public enum LogicalOperators
    {
        And = 0,
        Or = 1
    }
}
