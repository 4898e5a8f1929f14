/*
 * Checks DataTableController's operations on small typed tables built by Table, comparing column
 * names and rows as ItemArrays. Duplicate must copy columns, rows and primary key into an
 * independent table. Transpose turns each row into a column and each further column into a row.
 * Pivot spreads question-answer rows into one row per respondent, and SplitDataTableByGroupValue
 * gives one table per distinct group value. ConvertColumn changes a column in place, while
 * ReverseRowsInDataTable gives a reversed copy.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Sylanix.Base;
using Xunit;

public class DataTableControllerTests
{
    /// <summary>
    /// Column names and types are parallel arrays; each table is named "Survey", a name Transpose
    /// must keep.
    /// </summary>
    private static DataTable Table(string[] columns, Type[] types, params object[][] rows)
    {
        var table = new DataTable("Survey");
        for (int i = 0; i < columns.Length; i++)
            table.Columns.Add(columns[i], types[i]);
        foreach (object[] row in rows)
            table.Rows.Add(row);
        return table;
    }

    private static object[][] Rows(DataTable table)
    {
        // ItemArray copies a row's cells into an object[], where null cells appear as
        // DBNull.Value.
        return table.Rows.Cast<DataRow>().Select(r => r.ItemArray).ToArray();
    }

    private static string[] Columns(DataTable table)
    {
        return table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray();
    }

    [Fact]
    public void DuplicateCopiesColumnsRowsAndPrimaryKey()
    {
        DataTable source = Table(new[] { "Name", "Code", "Visits" }, new[] { typeof(string), typeof(string), typeof(int) },
            new object[] { "North", "N", 3 }, new object[] { "South", "S", 5 });
        source.PrimaryKey = new[] { source.Columns["Code"] };

        DataTable copy = DataTableController.Duplicate(source);
        // The source changes after copying, and the copy must still hold "North", so the two share
        // no rows.
        source.Rows[0]["Name"] = "changed";

        Assert.Equal(new[] { "Name", "Code", "Visits" }, Columns(copy));
        Assert.Equal(new[] { new object[] { "North", "N", 3 }, new object[] { "South", "S", 5 } }, Rows(copy));
        Assert.Equal("Code", copy.PrimaryKey.Single().ColumnName);
        // Rows.Find works only on a table with a primary key, so this checks that the copied key
        // is usable, not just listed.
        Assert.Equal("South", copy.Rows.Find("S")["Name"]);
    }

    [Fact]
    public void TransposeTurnsRowsIntoColumnsAndNumbersRepeatedHeaders()
    {
        DataTable source = Table(new[] { "Brand", "Wave 1", "Wave 2" }, new[] { typeof(string), typeof(int), typeof(int) },
            new object[] { "Acme", 10, 20 }, new object[] { "Acme", 11, 21 }, new object[] { "Bolt", 12, 22 },
            new object[] { "Acme", 13, 23 });

        DataTable transposed = DataTableController.Transpose(source);

        Assert.Equal("Survey", transposed.TableName);
        // The first header keeps the first source column's name. Each row's Brand becomes a
        // header, and a repeated name gets " (2)", " (3)" in order of appearance: Acme, Acme (2),
        // Bolt, Acme (3).
        Assert.Equal(new[] { "Brand", "Acme", "Acme (2)", "Bolt", "Acme (3)" }, Columns(transposed));
        // Each remaining column becomes a row that starts with its name; the int cells come out as
        // the strings "10" to "23".
        Assert.Equal(new[] { new object[] { "Wave 1", "10", "11", "12", "13" }, new object[] { "Wave 2", "20", "21", "22", "23" } },
            Rows(transposed));
    }

    [Fact]
    public void PivotMakesOneRowPerKeyAndOneColumnPerPivotValue()
    {
        DataTable answers = Table(new[] { "Respondent", "Question", "Answer" }, new[] { typeof(int), typeof(string), typeof(string) },
            new object[] { 10, "Age", "34" }, new object[] { 2, "Age", "25" }, new object[] { 2, "Score", "7" },
            new object[] { 10, "Score", null });

        // The arguments are the key column, the pivot column, the value column and the type of the
        // new value columns, so the string answers become int.
        DataTable pivot = DataTableController.Pivot(answers, "Respondent", "Question", "Answer", typeof(int));

        // The value columns follow the order in which the questions first appear: Age, then Score.
        Assert.Equal(new[] { "Respondent", "Age", "Score" }, Columns(pivot));
        Assert.Equal(typeof(int), pivot.Columns["Score"].DataType);
        // Rows come out in key order 2, 10 although 10 appears first, and 2 before 10 is numeric,
        // not string, order; the null answer becomes DBNull.
        Assert.Equal(new[] { new object[] { 2, 25, 7 }, new object[] { 10, 34, DBNull.Value } }, Rows(pivot));
    }

    [Fact]
    public void SplitByGroupValueWithAndWithoutTheSplitColumn()
    {
        DataTable sales = Table(new[] { "Region", "Sales" }, new[] { typeof(string), typeof(int) },
            new object[] { "North", 1 }, new object[] { "South", 2 }, new object[] { "North", 3 });

        // With false, Region is kept; tables are named by group value in order of first
        // appearance, and rows keep the source order.
        List<DataTable> kept = DataTableController.SplitDataTableByGroupValue(sales, "Region", false);
        Assert.Equal(new[] { "North", "South" }, kept.Select(t => t.TableName));
        Assert.Equal(new[] { new object[] { "North", 1 }, new object[] { "North", 3 } }, Rows(kept[0]));
        Assert.Equal(new[] { new object[] { "South", 2 } }, Rows(kept[1]));

        List<DataTable> removed = DataTableController.SplitDataTableByGroupValue(sales, "Region", true);
        // With true, Region is dropped from every piece.
        Assert.Equal(new[] { "Sales" }, Columns(removed[0]));
        Assert.Equal(new[] { new object[] { 1 }, new object[] { 3 } }, Rows(removed[0]));
        Assert.Equal(new[] { new object[] { 2 } }, Rows(removed[1]));
        // The source still has both columns, so the split works on copies.
        Assert.Equal(new[] { "Region", "Sales" }, Columns(sales));

        // A null Region forms its own group, named with an empty string, and its row keeps DBNull.
        sales.Rows.Add(null, 4);
        List<DataTable> withEmpty = DataTableController.SplitDataTableByGroupValue(sales, "Region", false);
        Assert.Equal(new[] { "North", "South", "" }, withEmpty.Select(t => t.TableName));
        Assert.Equal(new[] { new object[] { DBNull.Value, 4 } }, Rows(withEmpty[2]));
    }

    [Fact]
    public void ConvertColumnAndReverseRows()
    {
        DataTable table = Table(new[] { "Id", "Name" }, new[] { typeof(int), typeof(string) },
            new object[] { 1, "ann" }, new object[] { 2, "bo" }, new object[] { 3, "cy" });

        // ConvertColumn is called on the column and gets each cell as an object; its results
        // replace the cells in place, as the unreversed table shows.
        table.Columns["Name"].ConvertColumn(v => ((string)v).ToUpperInvariant());
        DataTable reversed = DataTableController.ReverseRowsInDataTable(table);

        Assert.Equal(new[] { new object[] { 1, "ANN" }, new object[] { 2, "BO" }, new object[] { 3, "CY" } }, Rows(table));
        // Reversal gives a new table with the rows last to first and leaves the original order in
        // table.
        Assert.Equal(new[] { new object[] { 3, "CY" }, new object[] { 2, "BO" }, new object[] { 1, "ANN" } }, Rows(reversed));
        // The reversed copy keeps int as the column type.
        Assert.Equal(typeof(int), reversed.Columns["Id"].DataType);
    }
}
