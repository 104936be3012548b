
/*
 * Describes a column to request from a view: its name, an alias, whether it appears in the select
 * list, and how it takes part in grouping.
 */
namespace GalviNor.Core.Data
{
    /// <summary>
    /// Specifies information about a data column on a Data View
    /// </summary>
    public class DbColumn : IDbColumn
    {
        private string name;


        private string alias;


        private bool includeInSelectClause;


        private ViewColumnGroupingMode groupingMode;

        /// <summary>
        /// A new column is selected by default. GroupingMode keeps its default of None, the first
        /// enum member, so no grouping applies until it is set.
        /// </summary>
        public DbColumn()
        {
            this.IncludeInSelectClause = true;
        }

        public string Name
        {
            get { return this.name; }
            set { this.name = value; }
        }





        public string Alias
        {
            get { return this.alias; }
            set { this.alias = value; }
        }





        public bool IncludeInSelectClause
        {
            get { return this.includeInSelectClause; }
            set { this.includeInSelectClause = value; }
        }





        public ViewColumnGroupingMode GroupingMode
        {
            get { return this.groupingMode; }
            set { this.groupingMode = value; }
        }
    }
}
