/*
 * Reads tabular data from delimited text or an xlsx worksheet into a DataTable, and writes a
 * DataTable back out as comma-separated text with quoting where needed. The file type is the text
 * after the last dot, compared case-sensitively, so ".CSV" or any other extension yields an empty
 * table. Text input gives string columns named from the first line.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic.FileIO;
using Sylanix.Spreadsheets;

namespace Ecotoxicity.Business
{
    public class Files
    {
        //Reads a text file where the first row defines the variable names
        //returns a datable.
        public static DataTable GetAsDataTable(string strFileName, string worksheetName = "Sheet1",
            string worksheetDataTableAddress = "A1:A1000")
        {
            string strExtension = strFileName.Split('.').Last();
            DataTable dtData = new DataTable();
            if (strExtension == "txt" || strExtension == "csv")
            {
                // The first record becomes the column names, and a repeated header makes
                // Columns.Add throw. A data row with more fields than headers throws on the index;
                // one with fewer leaves the remaining cells DBNull.
                using (TextFieldParser parser = new TextFieldParser(strFileName))
                {
                    // a .csv without a tab in its first line is comma-separated
                    bool commas = strExtension == "csv" && !File.ReadLines(strFileName).First().Contains("\t");
                    // A .txt file is always read as tab-separated.
                    parser.SetDelimiters(new String[] { commas ? "," : Convert.ToString('\t') });
                    string[] fields = parser.ReadFields();
                    foreach (string strItem in fields)
                    {
                        dtData.Columns.Add(strItem);
                    }

                    while (!parser.EndOfData)
                    {
                        DataRow rowData = dtData.NewRow();
                        fields = parser.ReadFields();
                        int i = 0;
                        foreach (string strItem in fields)
                        {
                            rowData[i] = strItem;
                            i++;
                        }
                        dtData.Rows.Add(rowData);
                    }
                }
            }
            else if (strExtension == "xlsx")
            {
                var tmpFile = new FileInfo(strFileName);
                // Reads the given range of the named worksheet, by default A1:A1000 of Sheet1.
                var file = new Data2ExcelController("database", tmpFile, null);
                dtData = file.GetDataTableFromWorksheet(worksheetName, worksheetDataTableAddress, true);
            }
            return dtData;
        }

        /// <summary>
        /// Overwrites the target with a header row of column names and one line per row; DBNull
        /// cells become empty fields. File.WriteAllText writes UTF-8 without a byte-order mark.
        /// </summary>
        public static void SaveDataTable(string strFileName, DataTable exportTable)
        {
            StringBuilder sb = new StringBuilder();
            IEnumerable<string> columnNames = exportTable.Columns.Cast<DataColumn>().
                                              Select(column => Quote(column.ColumnName));
            sb.AppendLine(string.Join(",", columnNames));

            foreach (DataRow row in exportTable.Rows)
            {
                IEnumerable<string> fields = row.ItemArray.Select(field => Quote(field.ToString()));
                sb.AppendLine(string.Join(",", fields));
            }
            File.WriteAllText(strFileName, sb.ToString());
        }

        //Quotes a field holding a comma, a quote or a line break
        private static string Quote(string field)
        {
            // Embedded quotes are doubled, e.g. a"b,c becomes "a""b,c". Other fields pass
            // unchanged.
            return field.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0 ? field : "\"" + field.Replace("\"", "\"\"") + "\"";
        }
    }
}
