/*
 * Name and grouping mode are all ColumnScript needs to render a column expression.
 */
namespace GalviNor.Core.Data
{
    public interface IDbColumn
    {
        string Name
        {
            get;
            set;
        }

        ViewColumnGroupingMode GroupingMode
        {
            get;
            set;
        }
    }
}
