/*
 * Checks that Files reads the same tab-delimited table from a .txt and from a .csv, writes a
 * comma-separated .csv that reads back, reads a worksheet built with EPPlus and gives an empty
 * table for other extensions. It then checks Formulas against figures worked by hand. Each file
 * gets a fresh name in the temp folder, so each read sees only what that test wrote. Text files
 * give their cells as strings, so the assertions compare "120.5" and not the number.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Ecotoxicity.Business;
using OfficeOpenXml;
using Xunit;

namespace Ecotoxicity.Business.Tests
{
    public class FilesAndFormulasTests
    {
        /// <summary>
        /// A GUID in "N" format (32 hex digits, no hyphens) names each file, so tests and runs do
        /// not share a file.
        /// </summary>
        static string TempFile(string extension)
        {
            return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
        }

        [Fact]
        public void ReadsTabDelimitedTextAndXlsxAndSavesCsv()
        {
            string text = TempFile(".txt"), tabCsv = TempFile(".csv");
            File.WriteAllText(text, "Species\tEC50\nDaphnia magna\t26\nDanio rerio\t120.5\n");
            // The same tab-delimited bytes under a .csv name must give the same columns and rows
            // as the .txt, so the reader does not treat every .csv as comma-separated.
            File.Copy(text, tabCsv);
            foreach (var file in new[] { text, tabCsv })
            {
                DataTable read = Files.GetAsDataTable(file);
                Assert.Equal(new[] { "Species", "EC50" }, read.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
                Assert.Equal(2, read.Rows.Count);
                Assert.Equal("120.5", read.Rows[1]["EC50"]);
            }
            DataTable table = Files.GetAsDataTable(text);

            string csv = TempFile(".csv");
            Files.SaveDataTable(csv, table);
            // The header becomes the first line and values are joined by commas without quotes;
            // "Daphnia magna" holds a space but no comma.
            Assert.Equal(new[] { "Species,EC50", "Daphnia magna,26", "Danio rerio,120.5" }, File.ReadAllLines(csv));
            // a .csv is read back comma-separated, a tab-delimited one as above
            table = Files.GetAsDataTable(csv);
            Assert.Equal("120.5", table.Rows[1]["EC50"]);

            string workbook = TempFile(".xlsx");
            using (var package = new ExcelPackage())
            {
                // The first row, A1, becomes the column name of the table read back.
                var sheet = package.Workbook.Worksheets.Add("Sheet1");
                sheet.Cells["A1"].Value = "EC50";
                sheet.Cells["A2"].Value = 26;
                sheet.Cells["A3"].Value = 120.5;
                package.SaveAs(new FileInfo(workbook));
            }
            table = Files.GetAsDataTable(workbook);
            Assert.Equal("EC50", table.Columns[0].ColumnName);
            // The numbers 26 and 120.5 are compared through ToString, so the test fixes their
            // text, not their type.
            Assert.Equal(new[] { "26", "120.5" }, table.Rows.Cast<DataRow>().Select(r => r[0].ToString()));

            // other extensions give an empty table
            table = Files.GetAsDataTable(TempFile(".dat"));
            // The .dat file was never created, yet the call is expected to return a table with no
            // columns and no rows rather than throw.
            Assert.Equal(0, table.Columns.Count);
            Assert.Equal(0, table.Rows.Count);

            foreach (var file in new[] { text, tabCsv, csv, workbook })
                File.Delete(file);
        }

        [Fact]
        public void FormulasGiveHandWorkedFigures()
        {
            // The cube root of 1 · 2 · 4 = 8 is 2.
            Assert.Equal(2.0, Formulas.GetGeometricMean(new List<double> { 1, 2, 4 }), 12);
            // 10! = 3628800, and 0! is 1.
            Assert.Equal(3628800, Formulas.Factorial(10));
            Assert.Equal(1, Formulas.Factorial(0));
            // one micromole of lead (207.2 g/mol)
            Assert.Equal(207.2, Formulas.ConvertMolToMicroGram(1e-6), 9);
            // -n - sum (2i-1)(ln F(i) + ln(1 - F(n+1-i))) / n
            Assert.Equal(0.3660280874077375, Formulas.AndersonDarlingStatistics(new List<double> { 0.7, 0.1, 0.4 }), 12);
            // interpolated where n p / 100 is whole, else nearest rank (rank = ceiling of n p / 100)
            Assert.Equal(1.05, Formulas.GetPercentile(5, Enumerable.Range(1, 20).Select(i => (double)i).ToArray()), 12);
            // 4 · 50 / 100 = 2 is whole, so the value lies between the 2nd and 3rd of the sorted
            // values 1, 2, 3, 4, giving 2.5; the input's order does not matter.
            Assert.Equal(2.5, Formulas.GetPercentile(50, new double[] { 4, 1, 3, 2 }), 12);
            // 10 · 95 / 100 = 9.5 is not whole, so the rank is 10 and the value is 10.
            Assert.Equal(10, Formulas.GetPercentile(95, Enumerable.Range(1, 10).Select(i => (double)i).ToArray()), 12);
            // 5 · 50 / 100 = 2.5 rounds up to rank 3, and the sorted values 10, 20, 30, 40, 50
            // give 30.
            Assert.Equal(30, Formulas.GetPercentile(50, new double[] { 50, 10, 40, 20, 30 }), 12);
            // 9 · 50 / 100 = 4.5 gives rank 5, the value 5.
            Assert.Equal(5, Formulas.GetPercentile(50, Enumerable.Range(1, 9).Select(i => (double)i).ToArray()), 12);
            // 8 · 5 / 100 = 0.4 gives rank 1, the smallest value, 1.
            Assert.Equal(1, Formulas.GetPercentile(5, Enumerable.Range(1, 8).Select(i => (double)i).ToArray()), 12);
        }
    }
}
