
/*
 * Describes one column of a DataView: Name is the key DataView uses for that column's cell in
 * every row, and Text is carried alongside it.
 */
namespace GalviNor.Core.Data
{
    public class DataViewColumn
    {

        private string name;


        private string text;

        public string Name
        {
            get
            {
                return this.name;
            }
            set
            {
                this.name = value;
            }
        }



        public string Text
        {
            get
            {
                return this.text;
            }
            set
            {
                this.text = value;
            }
        }
    }
}
