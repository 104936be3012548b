
/*
 * Names a column and the direction in which to sort it.
 */
namespace GalviNor.Core.Data
{
    /// <summary>
    /// Encapsula una instrucción de ordenación (Sort) aplicable sobre una tabla o vista
    /// </summary>
    public class DbColumnSort
    {

        private string name;


        /// <summary>
        /// Stays None until set, so a sort made with the parameterless constructor carries no
        /// direction.
        /// </summary>
        private SortDirections sortDirection = SortDirections.None;

        public DbColumnSort()
        {
        }

        /// <summary>
        /// Stores both values exactly as given and checks neither, so a null name is kept.
        /// </summary>
        public DbColumnSort(string name, SortDirections sortDirection)
        {
            this.name = name;
            this.sortDirection = sortDirection;
        }

        public string Name
        {
            get { return this.name; }
            set { this.name = value; }
        }



        public SortDirections SortDirection
        {
            get { return this.sortDirection; }
            set { this.sortDirection = value; }
        }
    }
}
