/*
 * Unit tests for the JSON compaction of a data view and for the row comparer, both fed by a
 * one-column City view built in memory by View, which adds the column before any row and sets each
 * cell only after its row has joined the view.
 */
using GalviNor.Core.Data;
using GalviNor.Core.Services;
using Xunit;

namespace GalviNor.Core.Services.Tests
{
    public class DataViewJsonTests
    {
        static DataView View(params string[] cities)
        {
            var view = new DataView();
            view.Columns.Add(new DataViewColumn { Name = "City" });
            foreach (string city in cities)
            {
                var row = new DataViewRow();
                view.Rows.Add(row);
                row["City"] = city;
            }
            return view;
        }

        [Fact]
        public void CompactDataViewForJson_WrapsTheSearchedTextInBoldAndKeepsNoTotal()
        {
            var result = new DataViewJsonResult();

            // The search text "ar" matches inside " Paris " regardless of case. The expected
            // output shows the cells trimmed and upper-cased, the match wrapped in bold tags, and
            // "Lima", which has no match, left unwrapped.
            result.CompactDataViewForJson(View(" Paris ", "Lima"), "ar");

            Assert.Equal(new object[] { "P<b>AR</b>IS" }, result.DataView.Rows[0]);
            Assert.Equal(new object[] { "LIMA" }, result.DataView.Rows[1]);
            Assert.Equal(-1, result.DataView.TotalItems);
        }

        [Fact]
        public void DataViewRowComparer_ComparesCellValuesByColumn()
        {
            DataView view = View("Quito", "Quito", "Cali");
            var comparer = new DataViewRowComparer();

            Assert.True(comparer.Equals(view.Rows[0], view.Rows[1]));
            Assert.False(comparer.Equals(view.Rows[0], view.Rows[2]));
            Assert.Equal(comparer.GetHashCode(view.Rows[0]), comparer.GetHashCode(view.Rows[1]));
        }
    }
}
