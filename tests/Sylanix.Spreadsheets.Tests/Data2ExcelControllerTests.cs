/*
 * Exercises Data2ExcelController and the static ExcelController helpers end to end. The helpers
 * create uniquely named temp files, build DataTables whose cells are all strings, and locate a row
 * by its label in column B. Most assertions join the text or fill of several cells with "|" and
 * compare the result to one string, so a single mismatch shows the whole row. Statistical
 * expectations rely on row tokens such as {{UWQN}} and on the worksheet kinds chosen through
 * FormatReference. Every test deletes its files at the end, and the download test relies on
 * Download removing its own file.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using OfficeOpenXml;
using OfficeOpenXml.ConditionalFormatting.Contracts;
using OfficeOpenXml.Drawing.Chart;
using OfficeOpenXml.Style;
using Sylanix.Spreadsheets;
using Xunit;
using Detail = Sylanix.Spreadsheets.Data2ExcelController.DataContextDetail;
using Ref = Sylanix.Spreadsheets.Data2ExcelController.FormatReference;

// Each test builds a workbook with the controller, saves it and reads it back with EPPlus.
// Columns of the tables: B label, C Total, D/E/F the sub-groups A/B/C.
public class Data2ExcelControllerTests
{
    /// <summary>
    /// ARGB hex strings in the form EPPlus returns from Rgb. Grey marks cells that were tested
    /// without a significant result, Higher and Lower mark significant differences, and Blue is the
    /// fill of context and letter-head cells and the font colour of header cells.
    /// </summary>
    const string Grey = "FFEBEEEF", Higher = "FFC8F9CE", Lower = "FFF9CEC8", Blue = "FF0089C4";

    static FileInfo Temp(string name)
    {
        // Guid format "N" gives 32 hex digits without hyphens, so each test and each run writes
        // its own file.
        return new FileInfo(Path.Combine(Path.GetTempPath(), "ss-" + name + "-" + Guid.NewGuid().ToString("N") + ".xlsx"));
    }

    /// <summary>
    /// Columns.Add(name) creates string columns, so numbers reach the controller as text such as
    /// "0.25" and the controller has to parse them. Each string[] row is passed as the params
    /// object[] of Rows.Add.
    /// </summary>
    static DataTable Table(string name, string[] columns, params string[][] rows)
    {
        var table = new DataTable(name);
        foreach (string column in columns) table.Columns.Add(column);
        foreach (string[] row in rows) table.Rows.Add(row);
        return table;
    }

    /// <summary>
    /// Scans column B from row `from` to the last used row. It throws when the label is missing, so
    /// a wrong layout fails with the label in the message.
    /// </summary>
    static int RowOf(ExcelWorksheet ws, string label, int from = 1)
    {
        for (int row = from; row <= ws.Dimension.End.Row; row++)
            if (ws.Cells[row, 2].Text == label) return row;
        throw new Exception(label + " not found");
    }

    static string Bg(ExcelRange cell)
    {
        // A cell with no fill yields an empty string, which expected values such as "|||" depend
        // on.
        return cell.Style.Fill.BackgroundColor.Rgb;
    }

    [Fact]
    public void WorkbookFromTemplateWithStylesIsNormalisedSavedAndDeleted()
    {
        FileInfo template = Temp("template"), file = Temp("book");
        using (var package = new ExcelPackage(template))
        {
            package.Workbook.Worksheets.Add("Cover").Cells["A1"].Value = "cover";
            package.Save();
        }
        // The template is saved with its own Cover sheet before the controller opens it, so the
        // reopened workbook must hold Cover followed by the added Data sheet.
        var controller = new Data2ExcelController("Sales report", file, template);
        ExcelWorksheet ws = controller.AddWorksheet("Data");
        // Row i + 2 receives style i, so the reads below map row 2 to the first style, row 3 to
        // the second, and so on up to row 8 for the seventh. Only the seventh style gets font size
        // 9 and a yellow background, and only the first gets a green font.
        var styles = (ExcelController.Styles[])Enum.GetValues(typeof(ExcelController.Styles));
        for (int i = 0; i < styles.Length; i++)
        {
            ws.Cells[i + 2, 3].Value = 0.25;
            ExcelController.Format(ws.Cells[i + 2, 3], styles[i], "0.0%", i == 6 ? 9 : 0, null, i == 0 ? Color.Green : (Color?)null, i == 6 ? Color.Yellow : (Color?)null);
        }
        ws.Column(2).Width = 20;
        // Afterwards untouched columns are 12 wide and plain rows 20 high. The widths and heights
        // already set (column A and row 1 by AddWorksheet, column B above) are kept.
        ExcelController.Normalise(ws, 12, 20);
        Assert.Equal(file.FullName, controller.SaveToFile().FullName);

        using (var package = new ExcelPackage(file))
        {
            Assert.Equal("Sales report", package.Workbook.Properties.Title);
            // The author is not passed in anywhere here; the controller supplies it.
            Assert.Equal("northwind-reports", package.Workbook.Properties.Author);
            Assert.Equal(new[] { "Cover", "Data" }, package.Workbook.Worksheets.Select(w => w.Name));
            Assert.Equal("cover", package.Workbook.Worksheets["Cover"].Cells["A1"].Text);
            ws = package.Workbook.Worksheets["Data"];
            ExcelStyle body = ws.Cells[2, 3].Style, context = ws.Cells[3, 3].Style, warning = ws.Cells[5, 3].Style, th = ws.Cells[8, 3].Style;
            // I20 was never written, so its font shows the worksheet default.
            Assert.Equal("Trebuchet MS", ws.Cells[20, 9].Style.Font.Name);
            Assert.Equal(8, ws.Cells[20, 9].Style.Font.Size);
            Assert.Equal(new object[] { ExcelHorizontalAlignment.Right, ExcelVerticalAlignment.Top, "FF008000" }, new object[] { body.HorizontalAlignment, body.VerticalAlignment, body.Font.Color.Rgb });
            Assert.Equal(new object[] { ExcelHorizontalAlignment.Left, "@", ExcelFillStyle.Solid, Blue, "FFFFFFFF" }, new object[] { context.HorizontalAlignment, context.Numberformat.Format, context.Fill.PatternType, context.Fill.BackgroundColor.Rgb, context.Font.Color.Rgb });
            Assert.True(ws.Cells[4, 3].Style.Font.Italic);
            Assert.True(warning.Font.Bold);
            Assert.Equal("FFF70404", warning.Font.Color.Rgb);
            Assert.Equal("25.0%", ws.Cells[6, 3].Text);
            Assert.Equal(new object[] { ExcelHorizontalAlignment.Left, "@" }, new object[] { ws.Cells[7, 3].Style.HorizontalAlignment, ws.Cells[7, 3].Style.Numberformat.Format });
            Assert.Equal(new object[] { true, "@", true, 9f, Blue, "FFFFFF00" }, new object[] { th.Font.Bold, th.Numberformat.Format, th.WrapText, th.Font.Size, th.Font.Color.Rgb, th.Fill.BackgroundColor.Rgb });
            // Normalise: default widths and heights only; column A, row 1 (AddWorksheet), column B and the header row (custom height) keep theirs
            Assert.Equal(new[] { 1.5, 20, 12 }, Enumerable.Range(1, 3).Select(c => ws.Column(c).Width));
            Assert.Equal(new[] { 8d, 20, 20 }, new[] { 1, 2, 7 }.Select(r => ws.Row(r).Height));
            Assert.NotEqual(20, ws.Row(8).Height);
        }
        // DeleteFile removes only the saved workbook; the template is deleted by the test itself.
        controller.DeleteFile();
        Assert.False(File.Exists(file.FullName));
        template.Delete();
    }

    [Fact]
    public void DataTablesWithMultiLevelHeadersSpecialRowsPatternsSpansCursorAndContext()
    {
        FileInfo file = Temp("tables");
        var controller = new Data2ExcelController("Tables", file);
        ExcelWorksheet ws = controller.AddWorksheet("Tables");
        // The detail flagged true ends up after the other one and in italics.
        controller.AddDataContextInfo(ws, new List<Detail> { new Detail("Base", "all", true), new Detail("Survey", "S1") });
        // Names are split on "__" into two header rows: G1 spans A and B (merged D7:E7) and G2
        // heads C. Columns without "__" show their name on the first header row only.
        string[] levels = { "label", "Total", "G1__A", "G1__B", "G2__C" };
        controller.AddDataTable(ws, Table("t1", levels, new[] { "{{UWN}}", "500", "250", "200", "50" },
            new[] { "{{UWQN}}", "400", "200", "160", "40" }, new[] { "{{WQN}}", "410.4", "205.2", "164.8", "40.4" },
            new[] { "Brand X", "0.25", "-", "0.2", "0.3" }, new[] { "Brand X", "0.125", "0.1", "0.15", "n/a" }, new[] { "Brand Y", "0.3", "0.4", "0.2", "0.1" },
            new[] { "{{BB}}", "0.2", "0.1", "0.3", "0.4" }, new[] { "{{TB}}", "0.5", "0.6", "0.4", "0.2" },
            new[] { "{{M}}", "3.214", "3.456", "3", "2" }, new[] { "{{SD}}", "1.1", "1.2", "1", "0.9" }), true);
        // The cursor is (row, column). After t1's body ends on row 18, the next table starts on
        // row 21 in column B, with two blank rows between.
        Assert.Equal(new Point(21, 2), controller.RefreshWorksheetCursor());
        var patterns = new Data2ExcelController.DataTableFormatPatterns();
        patterns.ColsFormatPattern.AddRange(new[] { "0%", "0.0%" });
        patterns.HeadRowsFormatPattern.Add("#,##0");
        patterns.BodyRowsFormatPattern.AddRange(new[] { "", "0.000" });
        patterns.FootRowsFormatPattern.Add("0.00%");
        // One span per column; the fourth column (B) covers two cells, which gives the E:F merges
        // on every row of t2.
        patterns.ColSpanPattern.AddRange(new uint[] { 1, 1, 1, 2 });
        controller.AddDataTable(ws, Table("t2", new[] { "label", "Total", "A", "B" }, new[] { "{{UWQN}}", "1200", "700", "500" },
            new[] { "r1", "0.25", "0.5", "0.75" }, new[] { "r2", "0.25", "0.5", "0.75" }, new[] { "{{TB}}", "0.25", "0.5", "0.75" },
            new[] { "r3", "0.25", "0.5", "0.75" }), true, patterns);
        // With these arguments the cursor stays on row 21 and moves to column H, one blank column
        // right of t2's last column F.
        Assert.Equal(new Point(21, 8), controller.RefreshWorksheetCursor(1, true, true));
        controller.AddDataTable(ws, Table("t3", new[] { "k", "v" }, new[] { "z", "5" }), false);
        // t1's head range covers both header rows and the three N rows (7-11), so only rows 12-18
        // are body.
        Assert.Equal(new[] { "t1 B7:F11 B12:F18", "t2 B21:F22 B23:F26", "t3 H21:I21 H22:I22" },
            controller.ExcelDataTables.Select(t => t.Key + " " + t.Value.HeadRange.Address + " " + t.Value.BodyRange.Address));
        // without a rendered head an N row stays in the body and takes the first head row format
        controller.RefreshWorksheetCursor(5, false, true);
        // The last argument leaves out the head, so all rows, including the N row, land in the
        // body H27:I28.
        controller.AddDataTable(ws, Table("t4", new[] { "k", "v" }, new[] { "{{UWQN}}", "7" }, new[] { "z", "5" }), false, patterns, false);
        Assert.Equal("H27:I28", controller.ExcelDataTables["t4"].BodyRange.Address);
        controller.SaveToFile();

        using (var package = new ExcelPackage(file))
        {
            ws = package.Workbook.Worksheets["Tables"];
            Func<int, string> row = r => string.Join("|", Enumerable.Range(2, 8).Select(c => ws.Cells[r, c].Text));
            // context: primary details first, the secondary one in italics, blank rows down to the first table at row 7
            Assert.Equal(new[] { "Survey|S1||||||", "Base|all||||||", "|||||||" }, new[] { 2, 3, 4 }.Select(row));
            Assert.Equal(new object[] { Blue, 10f, false, true, true }, new object[] { Bg(ws.Cells["G2"]), ws.Cells["B2"].Style.Font.Size, ws.Cells["B2"].Style.Font.Italic, ws.Cells["B3"].Style.Font.Italic, ws.Cells["G3"].Style.Font.Italic });
            // N rows join the head, "-" is 0, box rows in %, mean and SD with two decimals; in t2 the columns alternate 0% and 0.0%,
            // the head row is #,##0, the second body row 0.000, rows after a box row 0.00%, and B spans E:F
            Assert.Equal(new[] {
                "label|Total|G1||G2|||", "||A|B|C|||", "N (total, unweighted)|500|250|200|50|||", "N (question, unweighted)|400|200|160|40|||",
                "N (question, weighted)|410|205|165|40|||", "Brand X|0|0|0|0|||", "Brand X|0|0|0|n/a|||", "Brand Y|0|0|0|0|||",
                "bottom box|20%|10%|30%|40%|||", "top box|50%|60%|40%|20%|||", "mean|3.21|3.46|3.00|2.00|||", "standard deviation|1.10|1.20|1.00|0.90|||", "|||||||",
                "|||||||", "label|Total|A|B|||k|v", "N (question, unweighted)|1,200|700|500|||z|5",
                "r1|25%|50.0%|75%||||", "r2|0.250|0.500|0.750||||", "top box|25%|50%|75%||||", "r3|25.00%|50.00%|75.00%||||" },
                Enumerable.Range(7, 20).Select(row));
            // "-" is stored as the number 0, not as text.
            Assert.Equal(0d, ws.Cells["D12"].Value);
            // The ordinal sort puts "B12" before "D7". B12:B13 merges the two consecutive "Brand
            // X" labels, D7:E7 is the G1 header, and the E:F merges come from the span of 2.
            Assert.Equal(new[] { "B12:B13", "D7:E7" }.Concat(Enumerable.Range(21, 6).Select(r => "E" + r + ":F" + r)), ws.MergedCells.OrderBy(a => a, StringComparer.Ordinal));
            Assert.True(ws.Cells["F8"].Style.Font.Bold);
            // The label column is widened to 30, although no width was requested.
            Assert.Equal(30, ws.Column(2).Width);
            Assert.Equal("#,##0", ws.Cells["I27"].Style.Numberformat.Format);
        }
        file.Delete();
    }

    static readonly string[] Columns = { "label", "Total", "G1__A", "G1__B", "G2__C" };

    static DataTable Survey()
    {
        // Question N is 600 in total and 300/250/50 in sub-groups A/B/C, which the significance
        // tests use as sample sizes; the "rare" total of 0.04 is below the 5 % that Total needs
        // for rules.
        return Table("survey", Columns, new[] { "{{UWN}}", "700", "350", "300", "50" }, new[] { "{{UWQN}}", "600", "300", "250", "50" },
            new[] { "yes", "0.5", "0.56", "0.40", "0.70" }, new[] { "no", "0.5", "0.58", "0.50", "0.30" }, new[] { "rare", "0.04", "0.02", "0.06", "0.04" },
            new[] { "{{M}}", "4", "3.7", "3.2", "3.6" }, new[] { "{{SD}}", "1", "0.9", "1.1", "1.2" });
    }

    // Expected highlights worked out by hand from the tests' definitions (z against 1.96, n >= 30):
    // pooled two-proportion z for sub-group against total (TotalSigDiff) and within a header group (SubGroups),
    // pooled-SD z for means (SubGroups), unpooled z against the reference data (ReferenceData).
    [Fact]
    public void DataWorksheetsHighlightAgainstTotalSubGroupsAndReferenceData()
    {
        FileInfo file = Temp("stats");
        var controller = new Data2ExcelController("Stats", file);
        var patterns = new Data2ExcelController.DataTableFormatPatterns();
        patterns.ColsFormatPattern.Add("0%");
        patterns.HeadRowsFormatPattern.Add("0");
        controller.AddDataWorksheet("Total", Survey(), true, patterns, null, Ref.Total);
        // The last argument is the minimum sample size, so C with n = 50 is excluded and its N
        // cell marked instead.
        controller.AddDataWorksheet("TotalSigDiff", Survey(), true, patterns, null, Ref.TotalSigDiff, 100);
        DataTable std = Table("std", Columns, new[] { "mean", "1", "0.9", "1.1", "1.2" });
        // Keying the table on its label column lets its rows be found by label; this table
        // supplies the standard deviations for the "mean" row.
        std.PrimaryKey = new[] { std.Columns[0] };
        controller.AddDataWorksheet("SubGroups", new Dictionary<string, DataTable> { { "main", Survey() }, { "std", std } }, true, patterns, null, Ref.SubGroups);
        string[] n400 = { "n", "400", "400", "400", "400" }, n = { "n", "600", "300", "250", "50" }, rare = { "rare", "0.04", "0.04", "0.04", "0.04" };
        // Each reference row is followed by an "n" row of 400, which the unpooled z uses as the
        // reference sample size.
        DataTable reference = Table("ref", Columns, new[] { "yes", "0.45", "0.45", "0.5", "0.5" }, n400, new[] { "no", "0.5", "0.58", "0.5", "0.3" }, n400, rare, n400, rare, n400, rare, n400);
        DataTable uwn = Table("uwn", Columns, n, n, n, n, n, n, n, n, n, n);
        controller.AddDataWorksheet("ReferenceData", new Dictionary<string, DataTable> { { "main", Survey() }, { "ref", reference }, { "uwn", uwn } }, true, patterns, null, Ref.ReferenceData);
        controller.SaveToFile();

        using (var package = new ExcelPackage(file))
        {
            // Reads the fills of columns C to F (Total and A/B/C) on the row with that label.
            Func<ExcelWorksheet, string, string> fills = (ws, label) => string.Join("|", Enumerable.Range(3, 4).Select(c => Bg(ws.Cells[RowOf(ws, label), c])));
            // Total: five rules on each sub-group cell of rows whose total is above 5%, on the ratio to the total; none on the SD row
            ExcelWorksheet total = package.Workbook.Worksheets["Total"];
            string[] tests = { " >= 1.3", " >= 1.1", " >= .9", " >= .7", " < .7" }, colours = { Blue, "FF43C6FF", "FFF4F9FB", "FFF9CEC8", "FFF08A7D" };
            // Ratio is sub-group over total: yes A 0.56 / 0.5 = 1.12, mean A 3.7 / 4 = 0.925. Row
            // 8 ("rare", total 0.04) and the SD row get no rules.
            var ratios = new[] { "D6 1.12", "E6 0.8", "F6 1.4", "D7 1.16", "E7 1", "F7 0.6", "D9 0.925", "E9 0.8", "F9 0.9" };
            Assert.Equal(ratios.SelectMany(r => tests.Select((t, i) => r + t + " " + colours[i])),
                total.ConditionalFormatting.Select(r => r.Address + " " + ((IExcelConditionalFormattingExpression)r).Formula + " " + r.Style.Fill.BackgroundColor.Color.Value.ToArgb().ToString("X8")));
            // The Total column stays unfilled and the sub-groups are grey: the rare row is left
            // out of the ratio rules, yet its cells still get the neutral fill.
            Assert.Equal("|" + Grey + "|" + Grey + "|" + Grey, fills(total, "rare"));
            Assert.Equal("|||", fills(total, "standard deviation"));
            // TotalSigDiff: yes B (z=-2.66) lower, no A (z=2.27) higher; C (n=50) is under the limit of 100, its N in warning
            ExcelWorksheet sigDiff = package.Workbook.Worksheets["TotalSigDiff"];
            Assert.Equal(new[] { "|" + Grey + "|" + Lower + "|" + Grey, "|" + Higher + "|" + Grey + "|" + Grey, "|" + Grey + "|" + Grey + "|" + Grey, "|||" },
                new[] { "yes", "no", "rare", "mean" }.Select(l => fills(sigDiff, l)));
            ExcelRange nC = sigDiff.Cells[RowOf(sigDiff, "N (question, unweighted)"), 6];
            // Only the N of C (50, below 100) is bold red; B beside it (250) is not bold.
            Assert.Equal(new object[] { true, "FFF70404", false }, new object[] { nC.Style.Font.Bold, nC.Style.Font.Color.Rgb, nC.Offset(0, -1).Style.Font.Bold });
            // SubGroups: a row of letters under the head, under each row the letters of the columns that differ;
            // percentages within the group G1 only (A-B: yes z=3.74, no 1.88, rare 2.44), means across all (A-B 5.86, A-C 0.69, B-C 2.31)
            ExcelWorksheet subGroups = package.Workbook.Worksheets["SubGroups"];
            Func<int, string> letters = r => string.Join("|", Enumerable.Range(4, 3).Select(c => subGroups.Cells[r, c].Text));
            // The row of column letters sits directly under the question N row, where the head
            // ends.
            int head = RowOf(subGroups, "N (question, unweighted)") + 1;
            // The cell under a sub-group lists the letters it differs from, so "B|A|" means that A
            // and B differ from each other and C from neither.
            Assert.Equal(new[] { "A|B|C", "B|A|", "||", "B|A|", "B|A,C|B" }, new[] { head }.Concat(new[] { "yes", "no", "rare", "mean" }.Select(l => RowOf(subGroups, l) + 1)).Select(letters));
            // Letter-head cells have a white font on blue; letter cells under data rows have a
            // blue font on grey.
            Assert.Equal(new object[] { "FFFFFFFF", Blue, Blue, Grey }, new object[] { subGroups.Cells[head, 4].Style.Font.Color.Rgb, Bg(subGroups.Cells[head, 4]), subGroups.Cells[head + 2, 5].Style.Font.Color.Rgb, Bg(subGroups.Cells[head + 2, 5]) });
            // ReferenceData: yes Total z=1.55, A 2.90 higher, B -2.51 lower, C 2.88 higher; no equals its reference; rare within 1.96
            ExcelWorksheet referenceData = package.Workbook.Worksheets["ReferenceData"];
            // Traced for yes A: se = sqrt(0.56 x 0.44 / 300 + 0.45 x 0.55 / 400) = sqrt(0.000821 +
            // 0.000619) = 0.0380, and (0.56 - 0.45) / 0.0380 = 2.90, above 1.96, so the cell is
            // filled Higher.
            Assert.Equal(new[] { Grey + "|" + Higher + "|" + Lower + "|" + Higher, Grey + "|" + Grey + "|" + Grey + "|" + Grey, Grey + "|" + Grey + "|" + Grey + "|" + Grey, "|||" },
                new[] { "yes", "no", "rare", "mean" }.Select(l => fills(referenceData, l)));
        }
        file.Delete();
    }

    // Without the question N row no sample size is known: Total colours on the ratios alone, no difference is significant
    [Fact]
    public void HighlightingWithoutTheQuestionNRow()
    {
        FileInfo file = Temp("no-n");
        var controller = new Data2ExcelController("No N", file);
        foreach (Ref reference in new[] { Ref.Total, Ref.TotalSigDiff, Ref.SubGroups })
        {
            DataTable survey = Survey();
            // Index 1 is the {{UWQN}} row.
            survey.Rows.RemoveAt(1);
            controller.AddDataWorksheet(reference.ToString(), survey, true, null, null, reference);
        }
        controller.SaveToFile();

        using (var package = new ExcelPackage(file))
        {
            ExcelWorksheet total = package.Workbook.Worksheets["Total"], sigDiff = package.Workbook.Worksheets["TotalSigDiff"], subGroups = package.Workbook.Worksheets["SubGroups"];
            // 45 = 9 cells x 5 rules, the same count as with the N row, because Total uses ratios
            // and no sample size.
            Assert.Equal(45, total.ConditionalFormatting.Count);
            // The yes cells are still grey (tested), but with no sample size none of them is
            // significant.
            Assert.Equal(new[] { Grey, Grey, Grey }, Enumerable.Range(4, 3).Select(c => Bg(sigDiff.Cells[RowOf(sigDiff, "yes"), c])));
            // Only the letter head remains; nothing is written under "yes".
            Assert.Equal("A|B|C|||", string.Join("|", new[] { RowOf(subGroups, "N (total, unweighted)") + 1, RowOf(subGroups, "yes") + 1 }.SelectMany(r => Enumerable.Range(4, 3).Select(c => subGroups.Cells[r, c].Text))));
        }
        file.Delete();
    }

    // Under a comma-decimal culture the rules keep invariant numbers; a mean row without a total gets none
    [Fact]
    public void TotalRulesUseInvariantNumbersAndSkipAZeroTotal()
    {
        FileInfo file = Temp("culture");
        var controller = new Data2ExcelController("Culture", file);
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        // The inputs below use comma decimals such as "0,5", so they only parse correctly under
        // this culture; the finally block restores the previous culture for other tests.
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
        try
        {
            controller.AddDataWorksheet("Total", Table("survey", Columns, new[] { "{{UWQN}}", "600", "300", "250", "50" },
                new[] { "yes", "0,5", "0,56", "0,4", "0,7" }, new[] { "{{M}}", "-", "3", "3", "0" }), true, null, null, Ref.Total);
        }
        finally
        {
            Thread.CurrentThread.CurrentCulture = culture;
        }
        controller.SaveToFile();

        using (var package = new ExcelPackage(file))
            Assert.Equal(new[] { "D5 1.12", "E5 0.8", "F5 1.4" }, package.Workbook.Worksheets["Total"].ConditionalFormatting
                .Select(r => r.Address + " " + ((IExcelConditionalFormattingExpression)r).Formula).Where(f => f.EndsWith(" >= 1.3")).Select(f => f.Replace(" >= 1.3", "")));
        file.Delete();
    }

    [Fact]
    public void ChartWorksheetPlotsItsTableBelowTheContext()
    {
        FileInfo file = Temp("chart");
        var controller = new Data2ExcelController("Charts", file);
        controller.AddChartWorksheet("Fruit", Table("Fruit sold", new[] { "fruit", "count" }, new[] { "apple", "3" }, new[] { "pear", "5" }, new[] { "plum", "2" }),
            eChartType.ColumnClustered, null, new List<Detail> { new Detail("Survey", "S1") });
        controller.SaveToFile();

        using (var package = new ExcelPackage(file))
        {
            ExcelWorksheet ws = package.Workbook.Worksheets["Fruit"];
            // Single fails unless the sheet has exactly one drawing.
            var chart = (ExcelChart)ws.Drawings.Single();
            Func<string, string> cells = address =>
            {
                var range = new ExcelAddress(address);
                // Reads the first column of every row in the address, so a series reference can be
                // checked through the cells it points to.
                return string.Join("|", Enumerable.Range(range.Start.Row, range.Rows).Select(r => ws.Cells[r, range.Start.Column].Text));
            };
            // Values come from the count column and categories from the fruit column; the chart
            // title is the table name.
            Assert.Equal(new[] { "ColumnClustered", "Fruit sold", "3|5|2", "apple|pear|plum" },
                new[] { chart.ChartType.ToString(), chart.Title.Text, cells(chart.Series[0].Series), cells(chart.Series[0].XSeries) });
            // The context details are placed at L2:M2, beside the chart.
            Assert.Equal("Survey|S1", ws.Cells["L2"].Text + "|" + ws.Cells["M2"].Text);
        }
        file.Delete();
    }

    [Fact]
    public void TablesAreReadBackByNameAndByIndex()
    {
        FileInfo file = Temp("read");
        var writer = new Data2ExcelController("Read", file);
        ExcelWorksheet ws = writer.AddWorksheet("Data");
        writer.AddDataTable(ws, Table("first", new[] { "name", "score" }, new[] { "ann", "1" }, new[] { "bob", "2" }), false);
        writer.RefreshWorksheetCursor();
        writer.AddDataTable(ws, Table("second", new[] { "name", "score" }, new[] { "cat", "3" }), false);
        writer.SaveToFile();

        // A second controller on the same path reads the workbook that the first one saved.
        var reader = new Data2ExcelController("Read", file);
        Func<DataTable, string> text = t => t.TableName + ":" + string.Join(",", t.Columns.Cast<DataColumn>().Select(c => c.ColumnName)) + ":"
            + string.Join(";", t.Rows.Cast<DataRow>().Select(r => string.Join(",", r.ItemArray)));
        // The first table's header row B2 supplies the column names. Stopping at the first empty
        // row leaves out the second table, which follows two blank rows later.
        Assert.Equal("Data:name,score:ann,1;bob,2", text(reader.GetDataTableFromWorksheet("Data", "B2:C20", true)));
        // The uint overload selects the sheet by zero-based index. Without the stop, the two blank
        // rows come back as empty rows, and the second table's header is read as data.
        Assert.Equal("Data:name,score:ann,1;bob,2;,;,;name,score;cat,3", text(reader.GetDataTableFromWorksheet(0u, "B2:C8")));
        Assert.Equal("Data:name,score:ann,1;bob,2", text(reader.GetDataTableFromWorksheet("Data", stopOnEmptyRow: true)));
        Assert.Equal("Data:name,score:ann,1;bob,2;,;,;name,score;cat,3", text(reader.GetDataTableFromWorksheet(0u)));
        // An unknown sheet name or index yields an empty, unnamed DataTable rather than an
        // exception.
        Assert.Equal("::", text(reader.GetDataTableFromWorksheet("Other", "B2:C8")));
        Assert.Equal("::", text(reader.GetDataTableFromWorksheet(1u, "B2:C8")));
        reader.SaveToFile();
        file.Delete();
    }

    [Fact]
    public void DownloadSendsTheSavedWorkbookInTheRequestAndDeletesIt()
    {
        FileInfo file = Temp("download");
        // The lambda receives the path passed as the second argument. Download(true) sends the
        // saved workbook in the response, and the final assertion shows that it also deletes the
        // file.
        AspNetResponse response = AspNetRequest.Run(path =>
        {
            var controller = new Data2ExcelController("Download", new FileInfo(path));
            controller.AddWorksheet("Data").Cells["B2"].Value = "sent";
            controller.Download(true);
            return null;
        }, file.FullName);

        Assert.Equal("attachment; filename=\"" + file.Name + "\"", response.Header("Content-Disposition"));
        Assert.StartsWith("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", response.Header("Content-Type"));
        // The response body bytes must open as a valid workbook with the written cell.
        using (var package = new ExcelPackage(new MemoryStream(response.Body)))
            Assert.Equal("sent", package.Workbook.Worksheets["Data"].Cells["B2"].Text);
        Assert.False(File.Exists(file.FullName));
    }
}
