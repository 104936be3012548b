/*
 * Tests for TextFile, which writes delimited or fixed-width text from objects, data rows or table
 * collections and reads fixed-width files back into DataSet tables. A file holds ordered sections,
 * and each section's columns either bind to a property path or column name or hold a constant
 * Value. Writing walks ItemsSource with the sections. Reading matches each line to a section by
 * its identifier columns and adds a row to the table named after that section. Expected strings
 * end every line with CRLF, plus a trailing blank line when the source is a table collection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using GalviNor.Core.Text;
using Xunit;

namespace GalviNor.Core.Tests
{
    public class TextFileTests
    {
        public class Farm { public string Name { get; set; } }

        public class Shipment
        {
            public string Code { get; set; }
            public Farm Farm { get; set; }
            public DateTime Date { get; set; }
        }

        static TextFileColumn Bound(string header, string path, int length = 0)
        {
            // A bound column reads Value as a path. A positive length turns on space padding,
            // which the fixed-width test relies on.
            return new TextFileColumn { HeaderName = header, Binding = true, Value = path, Length = length, WithSpaces = length > 0 };
        }

        [Fact]
        public void Delimited_FromObjectsWithPathsFormatsAndConstants()
        {
            var file = new TextFile
            {
                ItemsSource = new List<Shipment>
                {
                    new Shipment { Code = "A1", Farm = new Farm { Name = "North" }, Date = new DateTime(2024, 5, 1) },
                    new Shipment { Code = "A2", Farm = new Farm { Name = "South" }, Date = new DateTime(2024, 5, 2) }
                }
            };
            // With IncludeColumnSequenceNumber, a line numbering the columns 1 to 4 comes before
            // the header line, as the expected output shows.
            var section = new TextFileSection { IncludeColumnNames = true, IncludeColumnSequenceNumber = true };
            section.Columns.Add(Bound("Code", "Code"));
            section.Columns.Add(Bound("Farm", "Farm.Name"));
            var date = Bound("Date", "Date");
            date.Format = "yyyyMMdd";
            section.Columns.Add(date);
            // Binding is false, so H is written as it stands on every row.
            section.Columns.Add(new TextFileColumn { HeaderName = "Kind", Value = "H" });
            file.Sections.Add(section);

            Assert.Equal("1,2,3,4\r\nCode,Farm,Date,Kind\r\nA1,North,20240501,H\r\nA2,South,20240502,H\r\n", file.BuildTextFile());

            ((List<Shipment>)file.ItemsSource)[0].Code = "A,1";
            // A value containing the delimiter makes BuildTextFile throw rather than quote the
            // field.
            Assert.Throws<Exception>(() => file.BuildTextFile());
        }

        [Fact]
        public void Delimited_KeepsTrailingEmptyFieldsAndAMissingPathPart()
        {
            var file = new TextFile { ItemsSource = new List<Shipment> { new Shipment { Code = "A1" } } };
            file.Sections.Add(new TextFileSection { Columns = { Bound("Code", "Code"), Bound("Farm", "Farm.Name"), Bound("Note", "Farm.Name") } });
            // Farm is null here, so Farm.Name yields an empty field instead of throwing. Both
            // trailing empty fields keep their commas: A1 followed by two commas.
            Assert.Equal("A1,,\r\n", file.BuildTextFile());

            var table = new DataTable();
            table.Columns.Add("Code");
            table.Columns.Add("Note");
            table.Rows.Add("A1", null);
            var data = new DataSet();
            data.Tables.Add(table);
            // ItemsSource becomes a table collection. The single table's rows are written, the
            // null Note becomes an empty field, and the output ends with an extra CRLF.
            file.ItemsSource = data.Tables;
            file.Sections[0].Columns.RemoveAt(2);
            file.Sections[0].Columns[1] = Bound("Note", "Note");
            Assert.Equal("A1,\r\n\r\n", file.BuildTextFile());
        }

        [Fact]
        public void FixedWidth_FromDataRowsPadsFields()
        {
            var table = new DataTable();
            table.Columns.Add("Code");
            table.Columns.Add("Boxes", typeof(int));
            table.Rows.Add("AB", 7);
            table.Rows.Add("ABCDEF", 12);
            var file = new TextFile { Type = TextFileType.FixedWidth, ItemsSource = table.Rows };
            // Code pads to 5 and Boxes to 3, so AB gets three spaces and 7 gets two. ABCDEF is
            // over 5 and is written whole, which pushes Boxes one place right.
            file.Sections.Add(new TextFileSection { Columns = { Bound("Code", "Code", 5), Bound("Boxes", "Boxes", 3) } });

            // Longer values are not cut.
            Assert.Equal("AB   7  \r\nABCDEF12 \r\n", file.BuildTextFile());
        }

        [Fact]
        public void HeaderDetailTotal_WritesDetailsAndTotalsUnderEachHeader()
        {
            var data = new DataSet();
            DataTable header = data.Tables.Add("H"), detail = data.Tables.Add("D"), total = data.Tables.Add("T");
            header.Columns.Add("Id", typeof(int)); header.Columns.Add("Invoice");
            detail.Columns.Add("Id", typeof(int)); detail.Columns.Add("Item");
            total.Columns.Add("Id", typeof(int)); total.Columns.Add("Sum");
            header.Rows.Add(1, "F-1"); header.Rows.Add(2, "F-2");
            detail.Rows.Add(2, "roses"); detail.Rows.Add(1, "tulips"); detail.Rows.Add(1, "lilies");
            total.Rows.Add(1, "30"); total.Rows.Add(2, "12");

            // IsSectionsRecursive makes the three sections nest: each header row is followed by
            // its detail rows and then its total rows.
            var file = new TextFile { Delimiter = "|", IsSectionsRecursive = true, ItemsSource = data.Tables };
            // The first column's RowKey links header, detail and total rows.
            file.Sections.Add(new TextFileSection { Columns = { new TextFileColumn { Value = "H", RowKey = "Id" }, Bound("Invoice", "Invoice") } });
            file.Sections.Add(new TextFileSection { Columns = { new TextFileColumn { Value = "D" }, Bound("Item", "Item") } });
            file.Sections.Add(new TextFileSection { Columns = { new TextFileColumn { Value = "T" }, Bound("Sum", "Sum") } });

            // Details keep their table order within each header: header 1 gets tulips then lilies,
            // and header 2 gets roses even though roses is the first detail row.
            Assert.Equal("H|F-1\r\nD|tulips\r\nD|lilies\r\nT|30\r\nH|F-2\r\nD|roses\r\nT|12\r\n\r\n", file.BuildTextFile());

            // Header and detail tables alone: no totals.
            data.Tables.Remove(total);
            // With the total table gone, the T section has nothing to write, so no T lines appear.
            Assert.Equal("H|F-1\r\nD|tulips\r\nD|lilies\r\nH|F-2\r\nD|roses\r\n\r\n", file.BuildTextFile());
        }

        [Fact]
        public void ReadTextFile_SplitsFixedWidthLinesIntoTablesBySection()
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".txt");
            // Positions are one-based. Position 1 is the record letter, 2 to 4 the Id and 6 to 12
            // the Price, so 0012550 at Scale 2 reads as 125.50.
            File.WriteAllText(path, "H001North\r\nD001 0012550\r\nD001 0012550\r\nD002 00003\r\nX999\r\n");
            try
            {
                var file = new TextFile { Type = TextFileType.FixedWidth };
                file.Sections.Add(new TextFileSection
                {
                    Name = "Headers",
                    IdentifierColumns = new List<TextFileColumn> { new TextFileColumn { StartIndex = 1, Length = 1, Value = "H" } },
                    Columns =
                    {
                        new TextFileColumn { HeaderName = "Id", StartIndex = 2, Length = 3, DateType = TextFileColumnDataType.Number },
                        new TextFileColumn { HeaderName = "Farm", StartIndex = 5, Length = 10 }
                    }
                });
                file.Sections.Add(new TextFileSection
                {
                    Name = "Lines",
                    IdentifierColumns = new List<TextFileColumn> { new TextFileColumn { StartIndex = 1, Length = 1, Value = "D" } },
                    Columns =
                    {
                        new TextFileColumn { HeaderName = "Id", StartIndex = 2, Length = 3, DateType = TextFileColumnDataType.Number, IsRecordIdentifier = true },
                        new TextFileColumn { HeaderName = "Price", StartIndex = 6, Length = 7, DateType = TextFileColumnDataType.Decimal, Scale = "2", IsNullable = true, IsRecordIdentifier = true }
                    }
                });

                DataSet result = file.ReadTextFile(path);

                Assert.Equal("North", result.Tables["Headers"].Rows[0]["Farm"]);
                DataTable lines = result.Tables["Lines"];
                // The repeated record is read once; a short line gives what it holds.
                Assert.Equal(2, lines.Rows.Count);
                Assert.Equal(125.50m, lines.Rows[0]["Price"]);
                Assert.Equal(2, lines.Rows[1]["Id"]);
                // The last D line holds only 00003 at positions 6 to 10, which is read at Scale 2
                // as 0.03.
                Assert.Equal(0.03m, lines.Rows[1]["Price"]);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void ReadTextFile_KeepsAccentsAndReadsBlankNumbersAndShortLines()
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".txt");
            // In the second row, positions 10 to 11 are spaces. The T line matches no section's
            // identifier.
            File.WriteAllText(path, "H1M\u00fcller 07\r\nH1N\u00fa\u00f1ez    \r\nT\r\n");
            try
            {
                var file = new TextFile { Type = TextFileType.FixedWidth };
                file.Sections.Add(new TextFileSection
                {
                    Name = "Headers",
                    IdentifierColumns = new List<TextFileColumn> { new TextFileColumn { StartIndex = 1, Length = 2, Value = "H1" } },
                    Columns =
                    {
                        new TextFileColumn { HeaderName = "Farm", StartIndex = 3, Length = 6 },
                        new TextFileColumn { HeaderName = "Boxes", StartIndex = 10, Length = 2, DateType = TextFileColumnDataType.Number }
                    }
                });

                DataTable headers = file.ReadTextFile(path).Tables["Headers"];

                // The test expects positions to count characters, not bytes, so the accented ü
                // does not shift Farm or the Boxes value 07 at positions 10 to 11.
                Assert.Equal("M\u00fcller", headers.Rows[0]["Farm"]);
                Assert.Equal(7, headers.Rows[0]["Boxes"]);
                Assert.Equal(DBNull.Value, headers.Rows[1]["Boxes"]);
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
