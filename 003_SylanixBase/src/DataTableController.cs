/*
 * Static helpers that reshape DataTable objects: copying, transposing, pivoting, splitting by a
 * column value, reversing row order and converting a column in place. Every method except
 * ConvertColumn builds and returns new tables and leaves the rows of its input unchanged.
 * ConvertColumn writes back into the column's own table. The methods are independent and need no
 * call order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Sylanix.Base
{
    public static class DataTableController
    {
        public static DataTable Duplicate(DataTable dataTable)
        {
            // Copies only column names, data types, row values and the primary key. Other column
            // settings and constraints are not carried over.
            DataTable newTable = new DataTable();

            foreach (DataColumn dataColumn in dataTable.Columns)
            {
                newTable.Columns.Add(dataTable.Columns[dataColumn.Ordinal].ColumnName, dataColumn.DataType);
            }
            int rowCounter = 0;
            foreach (DataRow dr in dataTable.Rows)
            {
                object[] objArray = new object[newTable.Columns.Count];
                foreach (DataColumn dataColumn in dataTable.Columns)
                {
                    // rowCounter points at the same row as dr, so this copies each cell of the
                    // current row by its column ordinal.
                    objArray[dataColumn.Ordinal] = dataTable.Rows[rowCounter].ItemArray[dataColumn.Ordinal];
                }
                newTable.Rows.Add(objArray);
                rowCounter += 1;
            }

            if (dataTable.PrimaryKey != null && dataTable.PrimaryKey.Count() > 0)
            {
                DataColumn[] dataColumns = new DataColumn[dataTable.PrimaryKey.Count()];
                int columnCounter = 0;
                foreach (DataColumn dataColumn in dataTable.PrimaryKey)
                {
                    // Key columns are matched by ordinal. This lines up because the new columns
                    // were added in the same order as the source's.
                    dataColumns[columnCounter] = newTable.Columns[dataColumn.Ordinal];
                    columnCounter++;
                }
                newTable.PrimaryKey = dataColumns;
            }
            return newTable;
        }

        public static DataTable Transpose(DataTable inputTable, bool renameDuplicateColumnNames = true)
        {
            DataTable outputTable = new DataTable();

            outputTable.TableName = inputTable.TableName;

            // Added without a type, so this column and every later output column hold strings.
            outputTable.Columns.Add(inputTable.Columns[0].ColumnName.ToString());

            foreach (DataRow inRow in inputTable.Rows)
            {
                string newColumn = inRow[0].ToString();
                if (renameDuplicateColumnNames) 
                {
                    // Finds the first free numeric suffix. For example, with "A" and "A (2)"
                    // already present, counter rises to 2, finds "A (2)" taken, loops, reaches 3
                    // and stops, giving "A (3)". When "A" is absent, counter stays at 1 and the
                    // name is left unchanged.
                    int counter = 1;
                    while (outputTable.Columns.Contains(newColumn))
                    {
                        counter++;
                        if (outputTable.Columns.Contains(newColumn + " (" + Convert.ToString(counter) + ")"))
                        {
                            continue;
                        }
                        else
                        {
                            break;
                        }
                    }
                    //More than one.
                    if (counter > 1)
                    {
                        newColumn += " (" + Convert.ToString(counter) + ")";
                    }
                   
                }
                // When renaming is turned off, a repeated name here throws a
                // DuplicateNameException.
                outputTable.Columns.Add(newColumn);
            }

            // Every input column after the first becomes an output row. For example, columns Name,
            // Q1 and Q2 with rows (X,1,2) and (Y,3,4) give columns Name, X and Y with rows
            // (Q1,1,3) and (Q2,2,4).
            for (int count = 1; count <= inputTable.Columns.Count - 1; count++)
            {
                DataRow newRow = outputTable.NewRow();
                newRow[0] = inputTable.Columns[count].ColumnName.ToString();
                for (int col = 0; col <= inputTable.Rows.Count - 1; col++)
                {
                    newRow[col + 1] = inputTable.Rows[col][count];
                }
                outputTable.Rows.Add(newRow);
            }
            return outputTable;
        }

        /// <summary>
        /// Pivots a data table
        /// </summary>
        /// <param name="inputTable"></param>
        /// <param name="keyColumnName"></param>
        /// <param name="pivotColumnKeyName"></param>
        /// <param name="pivotColumnValueName"></param>
        /// <param name="pivotColumnValueType"></param>
        /// <returns></returns>
        public static DataTable Pivot(DataTable inputTable, string keyColumnName, string pivotColumnKeyName, string pivotColumnValueName, Type pivotColumnValueType)
        {
            DataTable outputTable = new DataTable() { TableName = inputTable.TableName };
            // The key column keeps its type. Each distinct pivot key value, in first-seen order,
            // becomes a column of pivotColumnValueType.
            outputTable.Columns.Add(new DataColumn(inputTable.Columns[keyColumnName].ColumnName, inputTable.Columns[keyColumnName].DataType));

            List<string> pivotColumns = new List<string>();
            foreach (DataRow inputRow in inputTable.Rows)
            {
                string pivotColumn = inputRow[pivotColumnKeyName].ToString();
                if (!pivotColumns.Contains(pivotColumn))
                {
                    pivotColumns.Add(pivotColumn);
                }
            }
            pivotColumns.ForEach(c =>
            {
                outputTable.Columns.Add(new DataColumn(c, pivotColumnValueType));
            });

            // Sorting by key groups equal keys together, so one output row per key can be built in
            // a single pass.
            DataView sortedView = new DataView(inputTable);
            sortedView.Sort = keyColumnName + " ASC";
            inputTable = sortedView.ToTable();

            // Starts as a detached row whose DBNull key prints as an empty string, so the first
            // input row normally opens a new output row. If the first key also prints as empty,
            // its values are written into this row, which is never added to the table.
            DataRow newOutputRow = outputTable.NewRow();

            foreach (DataRow inRow in inputTable.Rows)
            {
                // Keys are compared as strings. For example, rows (1,Jan,5), (1,Feb,7) and
                // (2,Jan,3) give output rows (1,5,7) and (2,3,DBNull). A repeated pair of key and
                // pivot value overwrites the earlier value.
                if (newOutputRow[keyColumnName].ToString() != inRow[keyColumnName].ToString())
                {
                    newOutputRow = outputTable.NewRow();
                    newOutputRow[keyColumnName] = inRow[keyColumnName].ToString();
                    outputTable.Rows.Add(newOutputRow);
                }

                if (inRow[pivotColumnValueName] != DBNull.Value)
                {
                    newOutputRow[inRow[pivotColumnKeyName].ToString()] = Convert.ChangeType(inRow[pivotColumnValueName], pivotColumnValueType);
                }
                else
                {
                    newOutputRow[inRow[pivotColumnKeyName].ToString()] = DBNull.Value;
                }
            }

            return outputTable;
        }

        public static List<DataTable> SplitDataTableByGroupValue(DataTable dtSource, string splitColumnName, bool removeSplitColumn)
        {
            List<DataTable> returnList = new List<DataTable>();
            // A null split value is grouped as an empty string. Distinct uses a current-culture,
            // case-insensitive comparison and keeps one spelling per group, and that spelling
            // becomes the group table's name.
            var enumerable = dtSource.AsEnumerable().Select(tbl => new {tbl, filter =  tbl.Field<string>(splitColumnName) ?? ""}).Select(c => c.filter.ToString());
            List<string> filterList = enumerable.Distinct(StringComparer.CurrentCultureIgnoreCase).ToList();

            foreach (var item in filterList)
            {
                // Clone copies the schema without any rows.
                DataTable dt = dtSource.Clone();
                dt.TableName = item;
                // Rows are matched by lower-casing both sides, so "Red" and "RED" land in the same
                // table.
                var rows = dtSource.AsEnumerable().Select(tbl => new {tbl, filter = tbl.Field<string>(splitColumnName) ?? "" })
                    .Where(c=>c.filter.ToLower()== item.ToLower())
                    .Select(c=>c.tbl);

                rows.ToList().ForEach(c=>
                    dt.ImportRow(c)
                );
                if (removeSplitColumn)
                {
                    // Removed only after the import, so the split column still exists while rows
                    // are copied in.
                    dt.Columns.Remove(dt.Columns[splitColumnName]);
                }
                returnList.Add(dt);
            }
            return returnList;
        }

        /// <summary>
        /// Extension on DataColumn that replaces each value in the column with the result of the
        /// conversion. Each result must be assignable to the column's DataType.
        /// </summary>
        public static void ConvertColumn<T>(this DataColumn column, Func<object, T> conversion)
        {
            foreach (DataRow row in column.Table.Rows)
            {
                row[column] = conversion(row[column]);
            }
        }

        public static DataTable ReverseRowsInDataTable(DataTable inputTable)
        {
            DataTable outputTable = inputTable.Clone();

            // Clone copies only the schema, and importing from the last index down yields the rows
            // in reverse order.
            for (int i = inputTable.Rows.Count - 1; i >= 0; i--)
            {
                outputTable.ImportRow(inputTable.Rows[i]);
            }
            return outputTable;
        }
    }
}
