/*
 * GroupBy columns also go into GROUP BY; aggregate modes wrap the name; None and Expression emit
 * it unchanged.
 */
namespace GalviNor.Core.Data
{
    public enum ViewColumnGroupingMode
    {
        None=0,
        GroupBy=1,
        Min=2, 
        Max=3, 
        Sum=4, 
        Count=5, 
        CountBig=6,
        Expression=7,
        MinDistinct=8,
        MaxDistinct=9,
        CountDistinct=10,
        CountBigDistinct=11
    }
}
