namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    /// <summary>
    /// Define los estados de una entidad de Base de Datos (View - BDEntity)
    /// </summary>
    public enum BusinessObjectDatabaseStates
    {
        /// <summary>
        /// Database state of a business entity.
        /// </summary>
        New,
        Modified,
        Deleted
    }

    /// <summary>
    /// Specifies the type of condition to be applied  to a filter
    /// </summary>
    public enum ConditionTypes
    {
        /// <summary>
        /// Condition types. In, NotIn, Between and NotBetween take several ConditionValues. IsNull
        /// and IsNotNull take none.
        /// </summary>
        None,
        Like,
        NotLike,
        In,
        NotIn,
        EqualsTo,
        DifferentTo,
        GreaterThan,
        GreaterThanOrEqualsTo,
        LessThan,
        LessThanOrEqualsTo,
        /// <summary>
        /// In each combined range, the first part applies to the first value and the second part to
        /// the second. For example, GreaterThanOrEqualsToAndLessThan with values 1 and 5 matches
        /// values from 1 up to but not including 5.
        /// </summary>
        GreaterThanAndLessThan,
        GreaterThanAndLessThanOrEqualsTo,
        GreaterThanOrEqualsToAndLessThan,
        GreaterThanOrEqualsToAndLessThanOrEqualsTo,
        Between,
        NotBetween,
        IsNull,
        IsNotNull
    }

    /// <summary>
    /// Defines the different types of data
    /// </summary>
    public enum BasicDataTypes
    {
        /// <summary>
        /// Order matters: Text is the first member and so the default for every BasicDataTypes
        /// field.
        /// </summary>
        Text,
        Number,
        Boolean,
        Date
    }

    /// <summary>
    /// Represents the input type to a field
    /// </summary>
    public enum CustomDataTypeEntryModes
    {
        /// <summary>
        /// FreeValue is the first member and so the default entry mode.
        /// </summary>
        FreeValue,
        FixedListSingleSelection,
        FixedListMultiSelection
    }

    /// <summary>
    /// Represents the logical operator to apply between the conditions of a filter criteria .. ([Condition] And [Condition] And [Condition])
    /// </summary>
    public enum LogicalOperators
    {
        /// <summary>
        /// And is the first member and so the default for filters and groups.
        /// </summary>
        And,
        Or
    }

    /// <summary>
    /// Represents the direction of ordering to be applied to an ordering criteria (When sorting data)
    /// </summary>
    public enum SortDirections
    {
        /// <summary>
        /// None means no direction has been given. It is the default.
        /// </summary>
        None,
        Ascending,
        Descending
    }

    /// <summary>
    /// Defines the type of action to be taken when applying grouping to a query (function GROUP BY except Expression Grouping). 
    /// This is related with a <seealso cref="DbColumn">DbColumn object</seealso>
    /// </summary>
    public enum ViewColumnGroupingMode
    {
        /// <summary>
        /// No grouping will be applied to the column
        /// </summary>
        None,

        /// <summary>
        /// SQL Group By will be applied with the column
        /// </summary>
        GroupBy,

        /// <summary>
        /// SQL Min function will be applied on the column (when the we group the view)
        /// </summary>
        Min,

        /// <summary>
        /// SQL Max function will be applied on the column (when the we group the view)
        /// </summary>
        Max,

        /// <summary>
        /// SQL Sum function will be applied on the column (when the we group the view)
        /// </summary>
        Sum,

        /// <summary>
        /// SQL Count Function
        /// </summary>
        Count,

        /// <summary>
        /// SQL Count_Big Function
        /// </summary>
        CountBig,

        /// <summary>
        /// The column <seealso cref="DbColumn.Name"/> is the expression by which it is going to group
        /// by
        /// </summary>
        Expression,

        /// <summary>
        /// SQL Min function will be applied on the column with the distinct setting. (when the we group the view)
        /// </summary>
        MinDistinct,

        /// <summary>
        /// SQL Max function will be applied on the column with the distinct setting. (when the we group the view)
        /// </summary>
        MaxDistinct,

        /// <summary>
        /// SQL Count Function with the distinct setting
        /// </summary>
        CountDistinct,

        /// <summary>
        /// SQL Count_Big Function with the distinct setting
        /// </summary>
        CountBigDistinct
    }
}
