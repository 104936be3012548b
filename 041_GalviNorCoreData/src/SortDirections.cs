/*
 * ColumnSortsScript skips None sorts when it builds the ORDER BY text.
 */
namespace GalviNor.Core.Data
{
    public enum SortDirections
    {
        None = 0,
        Ascending = 1,
        Descending = 2
    }
}
