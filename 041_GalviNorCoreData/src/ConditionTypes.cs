/*
 * Filter comparison kinds that ColumnFilterScript turns into SQL operators such as LIKE, IN,
 * BETWEEN, IS NULL or plain comparisons, using the filter's condition values.
 */
namespace GalviNor.Core.Data
{
    public enum ConditionTypes
    {
        None = 0,
        Like = 1,
        NotLike = 2,
        In = 3,
        NotIn = 4,
        EqualsTo = 5,
        DifferentTo = 6,
        GreaterThan = 7,
        GreaterThanOrEqualsTo = 8,
        LessThan = 9,
        LessThanOrEqualsTo = 10,
        GreaterThanAndLessThan = 11,
        GreaterThanAndLessThanOrEqualsTo = 12,
        GreaterThanOrEqualsToAndLessThan = 13,
        GreaterThanOrEqualsToAndLessThanOrEqualsTo = 14,
        /// <summary>
        /// Between and NotBetween read the first two condition values, at indexes 0 and 1.
        /// </summary>
        Between = 15,
        NotBetween = 16,
        IsNull = 17,
        IsNotNull = 18
    }
}
