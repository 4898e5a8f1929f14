/*
 * Builds EPPlus workbooks from DataTables. A cursor walks each worksheet, with X as the row and Y
 * as the column. AddDataTable writes multi-level headers, statistic rows and number formats at the
 * cursor, and records the head and body ranges it wrote under the table's name. AddWorksheet
 * resets the cursor, the origin and that registry, so each new worksheet starts with an empty
 * registry. AddDataContextInfo, AddChart and RefreshWorksheetCursor move the cursor for the next
 * block. StatHighlightData reads the recorded ranges back and runs one of four colouring or
 * significance passes row by row, some of which insert rows and grow those ranges. Download and
 * SaveToFile save and dispose the package, while GetDataTableFromWorksheet reads a worksheet range
 * back into a DataTable of strings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using OfficeOpenXml;
using OfficeOpenXml.Style;
using System.Drawing;
using System.Data;
using System.Text.RegularExpressions;
using OfficeOpenXml.Drawing.Chart;
using Sylanix.Formulas;
using OfficeOpenXml.ConditionalFormatting.Contracts;
using OfficeOpenXml.ConditionalFormatting;
using Sylanix.Base;
using Sylanix.Files;

namespace Sylanix.Spreadsheets {
    /// <summary>
    /// Holds one ExcelPackage and its FileInfo for its whole life, plus an origin and a cursor that
    /// every Add method reads and moves. A worksheet must exist, either added here or supplied by
    /// the template, before tables, context blocks or charts are written. Download and SaveToFile
    /// both dispose the package, so they are the last calls made on an instance.
    /// </summary>
    public class Data2ExcelController {
        #region Controller properties

        /// <summary>
        /// A reference to the excel package that is being controlled.
        /// </summary>
        protected ExcelPackage ExcelPackage { get; set; }
        /// <summary>
        /// The workbook's file (the package forgets it when disposed).
        /// </summary>
        protected FileInfo ExcelFile { get; set; }
        /// <summary>
        /// The point on the current worksheet from which data should originate from.  
        /// The X value relates to the row (1-indexed) and the Y value relates to the column (1-indexed).
        /// </summary>
        private Point WorksheetOrigin { get; set; }
        /// <summary>
        /// The point on the current worksheet from which data should next be rendered.  
        /// The X value relates to the row (1-indexed) and the Y value relates to the column (1-indexed).
        /// </summary>
        protected Point WorksheetCursor { get; set; }
        /// <summary>
        /// A list of the DataTables added to the current worksheet.
        /// </summary>
        public Dictionary<string, ExcelDataTable> ExcelDataTables { get; set; }

        #endregion

        /// <summary>
        /// The package comes from ExcelController.Create, optionally based on a template. Only when
        /// the resulting workbook already has worksheets are the origin and cursor set to (2,2), so
        /// a table can go straight onto a template sheet. Otherwise both stay at the default Point
        /// (0,0) until AddWorksheet sets them.
        /// </summary>
        public Data2ExcelController(string title, FileInfo newFile, FileInfo templateFile = null) {
            this.ExcelPackage = ExcelController.Create(title, newFile, templateFile);
            this.ExcelFile = newFile;
            if (this.Worksheets().Count > 0) {
                this.WorksheetOrigin = new Point(2, 2);
                this.WorksheetCursor = new Point(this.WorksheetOrigin.X, this.WorksheetOrigin.Y);
                this.ExcelDataTables = null;
            }
        }

        /// <summary>
        /// Returns the package's live worksheet collection rather than a copy, so its Count
        /// reflects every AddWorksheet call made so far.
        /// </summary>
        public ExcelWorksheets Worksheets() {
            return this.ExcelPackage.Workbook.Worksheets;
        }

        /// <summary>
        /// Each new sheet gets the Body style on all its cells with the given font settings, and
        /// then becomes the target of the cursor. The cursor, origin and table registry are reset,
        /// so ExcelDataTables only describes tables added after this call.
        /// </summary>
        public ExcelWorksheet AddWorksheet(string title, int fontSize = 8, string fontName = "Trebuchet MS", Color? fontColor = null) {
            var worksheet = this.ExcelPackage.Workbook.Worksheets.Add(title);
            ExcelController.Format(worksheet.Cells, ExcelController.Styles.Body, fontSize: fontSize, fontName: fontName, fontColour: fontColor);
            // Column A and row 1 lie before the origin (2,2), so they are shrunk into a thin
            // margin around the content.
            worksheet.Column(1).Width = 1.5;
            worksheet.Row(1).Height = 8;
            //Reset worksheet point of orgin and cursor
            this.WorksheetOrigin = new Point(2, 2);
            this.WorksheetCursor = new Point(this.WorksheetOrigin.X, this.WorksheetOrigin.Y);
            //Reset list of excel DataTables
            this.ExcelDataTables = null;
            return worksheet;
        }

        /// <summary>
        /// Writes the header rows first, then one worksheet row per DataRow, starting at the
        /// cursor. It leaves the cursor one row below the last rendered row, with Y just past the
        /// last cell written. Token cells such as "{{BB}}" are overwritten in the caller's DataRow
        /// with their readable label, which StatHighlightData later relies on. The head and body
        /// ranges are registered under the table's TableName, and the same worksheet is returned.
        /// </summary>
        public ExcelWorksheet AddDataTable(ExcelWorksheet worksheet, DataTable pivotStructuredDataTable, bool firstColContainsRowHeaders, DataTableFormatPatterns dataTableFormatPatterns = null, bool renderHeaders = true, int bodyFontSize = 8, Color? bodyFontColour = null, int colHeaderFontSize = 9, Color? colHeaderFontColour = null, Color? colHeaderBackgroundColour = null) {
            var excelDataTable = new ExcelDataTable();
            // A null argument is replaced by empty lists, so every later Count and index lookup on
            // the patterns can run without null checks.
            if (dataTableFormatPatterns == null) {
                dataTableFormatPatterns = new DataTableFormatPatterns();
            }
            // The starting corner is captured before the cursor moves. It later bounds HeadRange,
            // BodyRange, the header formatting and the row-index arithmetic.
            int colCursorStartPoint = WorksheetCursor.Y;
            int rowCursorStartPoint = WorksheetCursor.X;
            List<int> usedRowCellsInSpan = new List<int>();
            List<int> resumeAfterSpan = new List<int>();
            // colSpan counts header rows: the number of "__" levels, at least 1 for a plain
            // column, plus one for each N row met in the body. rowSpan counts the statistic rows
            // (box, mean, standard deviation) met so far.
            uint colSpan = 0;
            uint rowSpan = 0;
            int ordinal = -1;
            //Render Cols
            string[] headerLevelPrevLabel = null;
            int[] headerLevelAccSpans = null;
            if (renderHeaders) {
                foreach (DataColumn dataColumn in pivotStructuredDataTable.Columns) {
                    if (dataColumn.Ordinal != ordinal) {
                        //Rows span differently
                        while (resumeAfterSpan.Contains(WorksheetCursor.Y)) {
                            WorksheetCursor = new Point(WorksheetCursor.X, WorksheetCursor.Y + 1);
                        }
                        // A name such as "Gender__Male" splits into levels "Gender" and "Male",
                        // and each level is written one row further down from the cursor row.
                        if (dataColumn.ColumnName.Contains("__")) {
                            string[] headerLevelNames = Regex.Split(dataColumn.ColumnName, "__");
                            //Detecting the first writing of headerLevel
                            if (headerLevelPrevLabel == null) {
                                headerLevelPrevLabel = new string[headerLevelNames.Length];
                                for (int currHeaderLevel = 0; currHeaderLevel < headerLevelNames.Length; currHeaderLevel++) {
                                    headerLevelPrevLabel[currHeaderLevel] = "";
                                }
                            }
                            if (headerLevelAccSpans == null) {
                                headerLevelAccSpans = new int[headerLevelNames.Length];
                                for (int currHeaderLevel = 0; currHeaderLevel < headerLevelNames.Length; currHeaderLevel++) {
                                    headerLevelAccSpans[currHeaderLevel] = 1;
                                }
                            }
                            // colSpan keeps the largest level count, so the header block is as
                            // tall as the deepest column name.
                            if (colSpan < headerLevelNames.Length) {
                                colSpan = (uint)headerLevelNames.Length;
                            }
                            int currHeaderIndex = 0;
                            foreach (string headerLabel in headerLevelNames) {
                                //If the nextLabel doesn't equal the prevLabel then we need to step down a row.
                                if (headerLevelNames[currHeaderIndex] != headerLevelPrevLabel[currHeaderIndex]) {
                                    if (headerLevelAccSpans[currHeaderIndex] > 1) {
                                        // The finished run occupies the acc columns just left of
                                        // the cursor. For example, with the cursor at column 6 and
                                        // a run of 3, columns 3 to 5 of that header row are
                                        // merged.
                                        worksheet.Cells[WorksheetCursor.X + currHeaderIndex, WorksheetCursor.Y - headerLevelAccSpans[currHeaderIndex], WorksheetCursor.X + currHeaderIndex, WorksheetCursor.Y - 1].Merge = true;
                                    }
                                    worksheet.Cells[WorksheetCursor.X + currHeaderIndex, WorksheetCursor.Y].Value = Convert.ToString(headerLevelNames[currHeaderIndex]);
                                    //Preparing next header vars
                                    headerLevelPrevLabel[currHeaderIndex] = headerLevelNames[currHeaderIndex];
                                    headerLevelAccSpans[currHeaderIndex] = 1;
                                }
                                else {
                                    // A repeated label leaves its cell blank and extends the run,
                                    // so the whole run can be merged once a different label or the
                                    // end of the columns closes it.
                                    headerLevelAccSpans[currHeaderIndex]++;
                                }
                                currHeaderIndex++;
                            }
                        }
                        else {
                            // A plain column still needs one header row, so colSpan is raised to
                            // at least 1.
                            if (colSpan == 0) {
                                colSpan = 1;
                            }
                            // Clearing the run lengths and previous labels makes a later "__"
                            // column begin new runs instead of extending labels written before
                            // this plain column.
                            if (headerLevelAccSpans != null) {
                                for (int currHeaderLevel = 0; currHeaderLevel < headerLevelAccSpans.Length; currHeaderLevel++) {
                                    headerLevelAccSpans[currHeaderLevel] = 1;
                                }
                            }
                            if (headerLevelPrevLabel != null) {
                                for (int currHeaderLevel = 0; currHeaderLevel < headerLevelPrevLabel.Length; currHeaderLevel++) {
                                    headerLevelPrevLabel[currHeaderLevel] = "";
                                }
                            }
                            worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y].Value = Convert.ToString(dataColumn.ColumnName);
                            // The header cell of the first column, which holds the row labels,
                            // gets the vertical header style.
                            if (WorksheetCursor.Y == colCursorStartPoint) {
                                ExcelController.Format(worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y], ExcelController.Styles.ThVertical);
                            }
                        }
                        // ColSpanPattern gives how many worksheet columns each data column
                        // occupies, indexed by DataColumn ordinal, and defaults to 1. For example,
                        // the pattern [1, 3] makes the second column three worksheet columns wide.
                        uint headerCellRowSpan = dataTableFormatPatterns.ColSpanPattern.Count > dataColumn.Ordinal ? dataTableFormatPatterns.ColSpanPattern[dataColumn.Ordinal] : 1;
                        if (headerCellRowSpan > 1) {
                            // With multi-level headers, the extra width is added to every level's
                            // pending run, so the merge done when the run closes covers it. A span
                            // of 3 adds 2 to each run. Plain headers are merged right away across
                            // the width on each header row.
                            if (headerLevelAccSpans != null) {
                                for (int currHeaderLevel = 0; currHeaderLevel < colSpan; currHeaderLevel++) {
                                    headerLevelAccSpans[currHeaderLevel] += ((int)headerCellRowSpan) - 1;
                                }
                            }
                            else {
                                for (int currHeaderLevel = 0; currHeaderLevel < colSpan; currHeaderLevel++) {
                                    worksheet.Cells[WorksheetCursor.X + currHeaderLevel, WorksheetCursor.Y, WorksheetCursor.X + currHeaderLevel, WorksheetCursor.Y + (int)(headerCellRowSpan) - 1].Merge = true;
                                }
                            }
                        }

                        WorksheetCursor = new Point(WorksheetCursor.X, WorksheetCursor.Y + (int)(headerCellRowSpan));
                    }
                }

                // Runs still open after the last column are merged here, ending at the column just
                // left of the cursor.
                if (headerLevelAccSpans != null) {
                    for (int currHeaderLevel = 0; currHeaderLevel < headerLevelAccSpans.Length; currHeaderLevel++) {
                        if (headerLevelAccSpans[currHeaderLevel] > 1) {
                            worksheet.Cells[WorksheetCursor.X + currHeaderLevel, WorksheetCursor.Y - headerLevelAccSpans[currHeaderLevel], WorksheetCursor.X + currHeaderLevel, WorksheetCursor.Y - 1].Merge = true;
                        }
                    }
                }

                //Making sure header rows are formatted correctly.
                for (int currHeaderLevel = 0; currHeaderLevel < colSpan; currHeaderLevel++) {
                    // The "@" text format keeps numeric-looking labels as text. The style covers
                    // every header row from the first column up to the last column written.
                    ExcelController.Format(worksheet.Cells[WorksheetCursor.X + currHeaderLevel, colCursorStartPoint, WorksheetCursor.X + currHeaderLevel, WorksheetCursor.Y - 1], ExcelController.Styles.ThHorizontal, "@", fontSize: colHeaderFontSize, fontColour: colHeaderFontColour, backgroundColour: colHeaderBackgroundColour);
                }

                // The cursor drops below all header rows. HeadRange then spans them, for example
                // B2:G3 for two header rows starting at B2. With renderHeaders false, HeadRange
                // stays null.
                WorksheetCursor = new Point(WorksheetCursor.X + (int)colSpan, WorksheetCursor.Y);
                excelDataTable.HeadRange = worksheet.Cells[rowCursorStartPoint, colCursorStartPoint, WorksheetCursor.X - 1, WorksheetCursor.Y - 1];
            }

            //Render Rows
            string rowHeaderFirstCellLabel = null;
            if (pivotStructuredDataTable.PrimaryKey.Count() == 1) {
                DataRow rowHeaderRow = pivotStructuredDataTable.Rows.Find("{{UWQN}}");
                if (rowHeaderRow != null) {
                    rowHeaderFirstCellLabel = Convert.ToString(rowHeaderRow[0]);
                }
            }
            // Each DataRow becomes one worksheet row. The first cell is the row label and may be a
            // "{{token}}" marking a statistic or sample-size row.
            foreach (DataRow currRow in pivotStructuredDataTable.Rows) {
                var isUnweightedNLabel = false;
                var isBoxLabel = false;
                var currentRowHeaderLabel = Convert.ToString(currRow[0]);
                if (currentRowHeaderLabel.StartsWith("{{") && currentRowHeaderLabel.EndsWith("}}")) {
                    // All leading and trailing braces are stripped, so "{{BB}}" becomes "BB".
                    // currentRowHeaderLabel keeps that bare token, which later picks the "0%" or
                    // "0.00" format. An unknown token leaves the cell text unchanged but still
                    // keeps its bare form here.
                    currentRowHeaderLabel = currentRowHeaderLabel.TrimStart('{').TrimEnd('}');
                    switch (currentRowHeaderLabel) {
                        case "BB":
                            currRow[0] = "bottom box"; isBoxLabel = true;
                            break;
                        case "TB":
                            currRow[0] = "top box"; isBoxLabel = true;
                            break;
                        case "M":
                            currRow[0] = "mean"; isBoxLabel = true;
                            break;
                        case "SD":
                            currRow[0] = "standard deviation"; isBoxLabel = true;
                            break;
                        case "UWN":
                            currRow[0] = "N (total, unweighted)"; isUnweightedNLabel = true;
                            break;
                        case "UWQN":
                            currRow[0] = "N (question, unweighted)"; isUnweightedNLabel = true;
                            break;
                        case "WQN":
                            currRow[0] = "N (question, weighted)"; isUnweightedNLabel = true;
                            break;
                    }
                }
                else {
                    if (string.IsNullOrEmpty(rowHeaderFirstCellLabel)) {
                        rowHeaderFirstCellLabel = currentRowHeaderLabel + (currentRowHeaderLabel.EndsWith(" (n)") ? "" : " (n)");
                    }
                }
                // Every row starts again at the table's first column.
                WorksheetCursor = new Point(WorksheetCursor.X, colCursorStartPoint);
                // N rows count as header rows. colSpan grows, so the index on the next lines
                // treats this row as head. When headers were rendered, HeadRange also grows by one
                // row, which matches the worksheet only if N rows directly follow the headers.
                if (isUnweightedNLabel) {
                    colSpan++;
                    //Without a rendered head the N row stays in the body
                    if (excelDataTable.HeadRange != null) {
                        excelDataTable.HeadRange = worksheet.Cells[excelDataTable.HeadRange.Start.Row, excelDataTable.HeadRange.Start.Column, excelDataTable.HeadRange.End.Row + 1, excelDataTable.HeadRange.End.Column];
                    }
                }
                else if (isBoxLabel) {
                    // A statistic row raises rowSpan. From then on, this row and every later row
                    // take the foot row patterns.
                    rowSpan++;
                }
                // This is the row's position in the body. For example, starting at row 2 with one
                // header row, the first data row sits at row 3, giving 3 - 1 - 2 = 0. If that row
                // is a UWQN row, colSpan becomes 2 first, giving -1, which marks a head row. The
                // next row, at row 4, then gives 4 - 2 - 2 = 0.
                int currColumn = WorksheetCursor.X - (int)(colSpan) - rowCursorStartPoint;
                int currentRowCellOrdinal = 0;
                foreach (var item in currRow.ItemArray) {
                    if (currentRowCellOrdinal != ordinal) {
                        //Columns span differently
                        while (resumeAfterSpan.Contains(WorksheetCursor.Y)) {
                            WorksheetCursor = new Point(WorksheetCursor.X, WorksheetCursor.Y + 1);
                        }
                        var itemAsString = Convert.ToString(item);
                        // A trailing " (n)" marker is removed from every cell, so "Male (n)" is
                        // written as "Male".
                        if (itemAsString.EndsWith(" (n)")) {
                            itemAsString = itemAsString.Substring(0, itemAsString.Length - 4);
                        }
                        worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y].Value = itemAsString;
                        if (WorksheetCursor.Y == colCursorStartPoint) {
                            ExcelController.Format(worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y], ExcelController.Styles.ThVertical);
                        }
                        // Cells after the first column are value cells. A "-" or "-1" placeholder
                        // is written as 0 rather than left as text.
                        if (WorksheetCursor.Y > colCursorStartPoint) {
                            string theValue = (string)worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y].Value;
                            if (theValue == "-" || theValue == "-1") {
                                theValue = "0";
                            }
                            double doubleValue = 0;
                            // Parsing uses the current culture. Text that doesn't parse stays a
                            // string and gets no numeric style.
                            var hasResolved = Double.TryParse(theValue, out doubleValue);
                            if (hasResolved) {
                                // Format precedence: "0" by default, then "0%" for BB and TB rows,
                                // then "0.00" for M and SD rows. Otherwise, only when
                                // ColsFormatPattern has entries, the column pattern applies and
                                // can be overridden by a row pattern.
                                string bodyCellExcelFormat = "0";
                                if (currentRowHeaderLabel == "BB" || currentRowHeaderLabel == "TB") {
                                    bodyCellExcelFormat = "0%";
                                }
                                else if (currentRowHeaderLabel == "M" || currentRowHeaderLabel == "SD") {
                                    bodyCellExcelFormat = "0.00";
                                }
                                else if (dataTableFormatPatterns.ColsFormatPattern.Count > 0) {
                                    //When currCol reaches available pattern format of ColsFormatPattern.Count, formatting continues where it starts.
                                    int currCol = WorksheetCursor.Y - colCursorStartPoint - 1;
                                    // The index counts worksheet columns after the label column
                                    // and wraps around the pattern. With ["0", "0.0"], the fourth
                                    // value column has index 3, and 3 % 2 = 1 selects "0.0".
                                    // Spanned columns shift this index, because it comes from the
                                    // cursor rather than the DataColumn ordinal.
                                    if (WorksheetCursor.Y - colCursorStartPoint - 1 < dataTableFormatPatterns.ColsFormatPattern.Count) {
                                        bodyCellExcelFormat = dataTableFormatPatterns.ColsFormatPattern[currCol];
                                    }
                                    else {
                                        bodyCellExcelFormat = dataTableFormatPatterns.ColsFormatPattern[currCol % dataTableFormatPatterns.ColsFormatPattern.Count];
                                    }

                                    //By default use BodyRows pattern
                                    List<string> rowsFormatPattern = dataTableFormatPatterns.BodyRowsFormatPattern;
                                    //If currColumn equal -1 the current cell is in the Head
                                    if (currColumn == -1) {
                                        rowsFormatPattern = dataTableFormatPatterns.HeadRowsFormatPattern;
                                    }
                                    //If rowSpan is greater than 0 the current cell is in an excel defined table Foot 
                                    if (rowSpan > 0) {
                                        rowsFormatPattern = dataTableFormatPatterns.FootRowsFormatPattern;
                                    }
                                    // Pattern index: head rows use colSpan minus the header row
                                    // count, foot rows use rowSpan - 1, and body rows use
                                    // currColumn. With one rendered header row, the first N row
                                    // gives 2 - 2 = 0 and a second N row gives 1. The first
                                    // statistic row gives foot index 0, and body row 4 gives 4.
                                    // Each index wraps around its list.
                                    int currRowPatternIndex = currColumn == -1 ? (int)colSpan - (renderHeaders ? 2 : 1) : rowSpan > 0 ? (int)rowSpan - 1 : currColumn;
                                    //Rows Format Pattern
                                    if (rowsFormatPattern.Count > 0) {
                                        var currRowFormatPart = "";
                                        if (currRowPatternIndex < rowsFormatPattern.Count) {
                                            currRowFormatPart = rowsFormatPattern[currRowPatternIndex];
                                        }
                                        else {
                                            currRowFormatPart = rowsFormatPattern[currRowPatternIndex % rowsFormatPattern.Count];
                                        }
                                        // An empty entry in a row pattern keeps the column's
                                        // format instead of replacing it.
                                        if (currRowFormatPart != "") {
                                            bodyCellExcelFormat = currRowFormatPart;
                                        }
                                    }
                                }

                                // The cell is rewritten as a double, so the worksheet holds a
                                // number that the chosen format and the TdNumerical style can
                                // display.
                                worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y].Value = doubleValue;
                                ExcelController.Format(worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y], ExcelController.Styles.TdNumerical, bodyCellExcelFormat, fontSize: bodyFontSize, fontColour: bodyFontColour);
                            }
                            else {
                                worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y].Value = theValue;
                            }
                        }

                        // Body cells use the same ColSpanPattern widths as the headers, so each
                        // value lines up under its merged header.
                        uint currentCellRowSpan = dataTableFormatPatterns.ColSpanPattern.Count > currentRowCellOrdinal ? dataTableFormatPatterns.ColSpanPattern[currentRowCellOrdinal] : 1;
                        if (currentCellRowSpan > 1) {
                            worksheet.Cells[WorksheetCursor.X, WorksheetCursor.Y, WorksheetCursor.X, WorksheetCursor.Y + ((int)currentCellRowSpan - 1)].Merge = true;
                        }
                        WorksheetCursor = new Point(WorksheetCursor.X, WorksheetCursor.Y + (int)currentCellRowSpan);
                    }
                    currentRowCellOrdinal++;
                }
                if (resumeAfterSpan != usedRowCellsInSpan) {
                    usedRowCellsInSpan = resumeAfterSpan;
                }
                else {
                    resumeAfterSpan.Clear();
                }
                // The cursor moves down one row. After the last row it sits just below the table,
                // which is where BodyRange ends and where RefreshWorksheetCursor continues from.
                WorksheetCursor = new Point(WorksheetCursor.X + 1, WorksheetCursor.Y);
            }
            // Only unspanned tables autofit the label column.
            if (dataTableFormatPatterns.ColSpanPattern.Count == 0) {
                worksheet.Column(colCursorStartPoint).AutoFit();
            }

            // Runs of equal labels in the first column are merged vertically and aligned to the
            // top. For example, "Male", "Male", "Female" merges the first two cells. The scan
            // starts at the table's first row, so header cells take part too.
            if (firstColContainsRowHeaders) {
                string currentCellValue = "";
                int? headerMergeStartPoint = null;
                for (int currRow = rowCursorStartPoint; currRow < WorksheetCursor.X; currRow++) {
                    string nextCellValue = Convert.ToString(worksheet.Cells[currRow, colCursorStartPoint].Value);
                    // The currRow guard stops the first row from matching the initial empty
                    // comparison value. A merge starts one row above the first repeat.
                    if (nextCellValue == currentCellValue && currRow > rowCursorStartPoint) {
                        if (headerMergeStartPoint == null) {
                            headerMergeStartPoint = currRow - 1;
                        }
                    }
                    else {
                        if (headerMergeStartPoint != null) {
                            worksheet.Cells[(int)headerMergeStartPoint, colCursorStartPoint, currRow - 1, colCursorStartPoint].Merge = true;
                            worksheet.Cells[(int)headerMergeStartPoint, colCursorStartPoint].Style.VerticalAlignment = ExcelVerticalAlignment.Top;
                            headerMergeStartPoint = null;
                        }
                        currentCellValue = Convert.ToString(worksheet.Cells[currRow, colCursorStartPoint].Value);
                    }
                }
                // A run that reaches the last rendered row is merged here, because the loop closes
                // a run only when a different value follows it.
                if (headerMergeStartPoint != null) {
                    worksheet.Cells[(int)headerMergeStartPoint, colCursorStartPoint, WorksheetCursor.X - 1, colCursorStartPoint].Merge = true;
                    worksheet.Cells[(int)headerMergeStartPoint, colCursorStartPoint].Style.VerticalAlignment = ExcelVerticalAlignment.Top;
                    headerMergeStartPoint = null;
                }

                // This fixed width overrides the autofit applied above when there is no span
                // pattern.
                if (dataTableFormatPatterns.ColSpanPattern.Count == 0) {
                    worksheet.Column(colCursorStartPoint).Width = 30;
                }

            }
            // With no head, the body is the whole rendered block. With a head, the body starts at
            // the row after it and is set only if at least one row follows. Otherwise BodyRange
            // stays null.
            if (excelDataTable.HeadRange == null) {
                excelDataTable.BodyRange = worksheet.Cells[rowCursorStartPoint, colCursorStartPoint, WorksheetCursor.X - 1, WorksheetCursor.Y - 1];
            }
            else if (excelDataTable.HeadRange.End.Row + 1 <= WorksheetCursor.X - 1) {
                excelDataTable.BodyRange = worksheet.Cells[excelDataTable.HeadRange.End.Row + 1, excelDataTable.HeadRange.Start.Column, WorksheetCursor.X - 1, WorksheetCursor.Y - 1];
            }

            //Rendering Data Complete, make accessible to external methods ...
            var currDataTableID = pivotStructuredDataTable.TableName;
            // Only named tables are registered, so unnamed ones are invisible to
            // RefreshWorksheetCursor and StatHighlightData. Dictionary.Add throws when the same
            // name is added twice on one worksheet.
            if (!string.IsNullOrEmpty(currDataTableID)) {
                if (ExcelDataTables == null) {
                    ExcelDataTables = new Dictionary<string, ExcelDataTable>();
                }
                ExcelDataTables.Add(currDataTableID, excelDataTable);
            }

            return worksheet;
        }

        /// <summary>
        /// Moves the cursor past the last block and returns it. Horizontally, it goes to the same
        /// row one column past the block plus the margin. Vertically, it goes down by the margin,
        /// back to the origin column. With fromLastExcelTable, the last registered table's ranges
        /// are used instead of the cursor. For example, a body ending at row 20 with margin 2 gives
        /// row 22, and a head ending at column H gives column K.
        /// </summary>
        public Point RefreshWorksheetCursor(int marginCellsCount = 2, bool horizontally = false, bool fromLastExcelTable = false) {
            if (horizontally) {
                if (fromLastExcelTable && ExcelDataTables != null) {
                    WorksheetCursor = new Point(ExcelDataTables.Last().Value.HeadRange.Start.Row, ExcelDataTables.Last().Value.HeadRange.End.Column + 1 + marginCellsCount);
                }
                else {
                    // After AddDataTable, Y already sits one past the last cell written. Adding 1
                    // + margin therefore leaves margin + 1 empty columns before the next block.
                    WorksheetCursor = new Point(WorksheetCursor.X, WorksheetCursor.Y + 1 + marginCellsCount);
                }
            }
            else {
                if (fromLastExcelTable && ExcelDataTables != null) {
                    WorksheetCursor = new Point(ExcelDataTables.Last().Value.BodyRange.End.Row + marginCellsCount, ExcelDataTables.Last().Value.BodyRange.Start.Column);
                }
                else {
                    // X already sits one below the last row, so adding the margin leaves that many
                    // empty rows and returns to the origin column.
                    WorksheetCursor = new Point(WorksheetCursor.X + marginCellsCount, WorksheetOrigin.Y);
                }
            }
            return WorksheetCursor;
        }

        /// <summary>
        /// Inserts a label/value block at the origin, pushing existing content down, styles it, and
        /// moves the cursor below it. Nothing happens for a null list.
        /// </summary>
        public ExcelWorksheet AddDataContextInfo(ExcelWorksheet worksheet, List<DataContextDetail> dataContextInfo, int fontSize = 10, string fontName = "Trebuchet MS", Color? fontColour = null, Color? backgroundColour = null) {
            if (dataContextInfo != null) {
                int row = WorksheetOrigin.X;
                int col = WorksheetOrigin.Y;
                // OrderBy is a stable sort, so primary details keep their order and secondary ones
                // follow at the bottom. That lets the block's last rows be highlighted as a group.
                List<DataContextDetail> orderedDataContextInfo = dataContextInfo.OrderBy(detail => detail.Secondary).ToList();
                int numOfSecondaryDetails = 0;
                foreach (DataContextDetail currentDetailRow in orderedDataContextInfo) {
                    // Each detail inserts a fresh row at the current position, so earlier
                    // worksheet content moves down rather than being overwritten.
                    worksheet.InsertRow(row, 1);
                    worksheet.Cells[row, col].Value = currentDetailRow.Label;
                    worksheet.Cells[row, col + 1].Value = currentDetailRow.Value;
                    if (currentDetailRow.Secondary) {
                        numOfSecondaryDetails++;
                    }
                    row++;
                }
                // Formatting Context worksheet cells
                int contextRightMarginPoint = worksheet.Dimension.End.Column;
                // The styled block reaches the worksheet's rightmost used column, and at least 5
                // columns past the origin column.
                if ((worksheet.Dimension.End.Column - WorksheetOrigin.Y) < 5) {
                    contextRightMarginPoint = WorksheetOrigin.Y + 5;
                }
                ExcelRange contextRange = worksheet.Cells[WorksheetOrigin.X, WorksheetOrigin.Y, row - 1, contextRightMarginPoint];
                ExcelController.Format(contextRange, ExcelController.Styles.Context, "@", fontSize: fontSize, fontName: fontName, fontColour: fontColour, backgroundColour: backgroundColour);
                // Highlighting Em minimum sample column label
                if ((contextRange.End.Row - numOfSecondaryDetails + 1) <= contextRange.End.Row) {
                    ExcelRange emContextRange = worksheet.Cells[(contextRange.End.Row - numOfSecondaryDetails + 1), contextRange.Start.Column, contextRange.End.Row, contextRightMarginPoint];
                    ExcelController.Format(emContextRange, ExcelController.Styles.Em);
                }
                // Two blank rows are inserted below the block to separate it from what follows.
                worksheet.InsertRow(row, 1);
                row++;
                worksheet.InsertRow(row, 1);
                worksheet.Column(WorksheetOrigin.Y).AutoFit();
                // For example, with origin (2,2) and three details, rows 2 to 4 are filled and row
                // ends at 6. The cursor moves from row 2 to row 8, leaving rows 5 to 7 empty.
                WorksheetCursor = new Point(WorksheetCursor.X + row, WorksheetCursor.Y);
            }
            return worksheet;
        }

        /// <summary>
        /// Holds one context line: a label in the origin column, its value in the next column, and
        /// whether it belongs to the highlighted secondary group.
        /// </summary>
        public class DataContextDetail {
            public string Label { get; set; }
            public string Value { get; set; }
            public bool Secondary { get; set; }
            public DataContextDetail(string label, string value, bool secondary = false) {
                this.Label = label;
                this.Value = value;
                this.Secondary = secondary;
            }
        }

        public ExcelWorksheet AddDataWorksheet(string title, DataTable gridViewPreparedDataTable, bool firstColContainsRowHeaders, DataTableFormatPatterns dataTableFormatPatterns = null, List<DataContextDetail> dataContextInfo = null, FormatReference? conditionalColouringReference = null, uint sampleLowerLimit = 0, bool includeSigDiffAcrossGroups = false, int decimalsUsedForMarkup = -1, bool nDataIncludedInWorksheet = false) {
            // Wraps a single table under the "main" key that the dictionary overload and
            // StatHighlightData look up.
            return AddDataWorksheet(title, new Dictionary<string, DataTable> { {"main", gridViewPreparedDataTable } }, firstColContainsRowHeaders, dataTableFormatPatterns, dataContextInfo, conditionalColouringReference, sampleLowerLimit, includeSigDiffAcrossGroups, decimalsUsedForMarkup, nDataIncludedInWorksheet);
        }

        /// <summary>
        /// Builds a complete data sheet in a fixed order: a new worksheet, an optional context
        /// block, the "main" table, then colouring. The order matters, because colouring reads the
        /// ranges and rewritten labels that AddDataTable leaves behind. The dictionary must contain
        /// "main". It may also hold the "std", "ref" and "uwn" tables used by some colouring modes.
        /// </summary>
        public ExcelWorksheet AddDataWorksheet(string title, Dictionary<string, DataTable> pivotStructuredDataTables, bool firstColContainsRowHeaders, DataTableFormatPatterns dataTableFormatPatterns = null, List<DataContextDetail> dataContextInfo = null, FormatReference? conditionalColouringReference = null, uint sampleLowerLimit = 0, bool includeSigDiffAcrossGroups = false, int decimalsUsedForMarkup = -1, bool nDataIncludedInWorksheet = false) {
            var currDataWorksheet = this.AddWorksheet(title, 8);
            if (dataContextInfo != null && dataContextInfo.Count > 0) {
                currDataWorksheet = this.AddDataContextInfo(currDataWorksheet, dataContextInfo);
            }
            // Giving the caller's table a name ensures AddDataTable registers it, so
            // ExcelDataTables is not null on the next line.
            pivotStructuredDataTables["main"].TableName = "pivot results";
            currDataWorksheet = this.AddDataTable(currDataWorksheet, pivotStructuredDataTables["main"], firstColContainsRowHeaders, dataTableFormatPatterns);
            // AddWorksheet emptied the registry, so its only entry, and thus Last(), is the table
            // just rendered.
            StatHighlightData(this.ExcelDataTables.Last().Value, pivotStructuredDataTables, conditionalColouringReference, sampleLowerLimit, includeSigDiffAcrossGroups, decimalsUsedForMarkup, nDataIncludedInWorksheet, currDataWorksheet, useCellBgForMarkup: true);
            return ExcelController.Normalise(currDataWorksheet, ExcelController.DefaultColWidth, ExcelController.DefaultRowHeight);
        }

        /// <summary>
        /// When a colouring mode is given, it walks every body row and applies that mode's pass.
        /// Nothing is done for a null mode. The return value counts the header rows that the
        /// SubGroups mode inserted above the body; every other mode returns 0. The table's
        /// BodyRange is read on each pass, and SubGroups mode also needs HeadRange.
        /// </summary>
        public int StatHighlightData(ExcelDataTable excelDataTable, Dictionary<string, DataTable> pivotStructuredDataTables, FormatReference? conditionalColouringReference, uint sampleLowerLimit, bool includeSigDiffAcrossGroups, int decimalsUsedForMarkup, bool nDataIncludedInWorksheet, ExcelWorksheet worksheet, Color? colourSigLower = null, Color? colourSigHigher = null, bool useCellBgForMarkup = true) {
            int extraRowsAdded = 0;
            if (conditionalColouringReference != null) {
                string uwNRowHeaderLabel = null;
                // This is the label AddDataTable writes over a "{{UWQN}}" token, so it is only
                // found when this runs after the table has been rendered.
                var uwNLabel = "N (question, unweighted)";
                foreach (DataRow structuredDataTableRow in pivotStructuredDataTables["main"].Rows) {
                    if (Convert.ToString(structuredDataTableRow[0]) == uwNLabel) {
                        uwNRowHeaderLabel = uwNLabel;
                        break;
                    }
                }

                int rowDataCount = 0;
                // The end row is read again on each pass, because SubGroups colouring inserts rows
                // and extends BodyRange while the loop runs.
                for (int currRow = excelDataTable.BodyRange.Start.Row; currRow <= excelDataTable.BodyRange.End.Row; currRow++) {
                    using (ExcelRange rowDataRange = worksheet.Cells[currRow, excelDataTable.BodyRange.Start.Column, currRow, excelDataTable.BodyRange.End.Column]) {
                        switch (conditionalColouringReference) {
                            //Colour code each cell comparative to the total column
                            case FormatReference.Total:
                                // When N data is interleaved, every odd row holds sample sizes, so
                                // only even rows are coloured.
                                if (!nDataIncludedInWorksheet || (nDataIncludedInWorksheet && (rowDataCount % 2) == 0)) {
                                    excelDataTable = ColourCodeComparedToTotal(excelDataTable, rowDataRange, uwNRowHeaderLabel, nDataIncludedInWorksheet, sampleLowerLimit, decimalsUsedForMarkup: decimalsUsedForMarkup, totalLowerBound: 0.05, useCellBgForMarkup: useCellBgForMarkup);
                                }
                                break;
                            //Colour code ignore any comparison to the total column. Only show cell data is sig. different to the total column.
                            case FormatReference.TotalSigDiff:
                                if (!nDataIncludedInWorksheet || (nDataIncludedInWorksheet && (rowDataCount % 2) == 0)) {
                                    excelDataTable = ColourCodeSigDiffToTotal(excelDataTable, rowDataRange, uwNRowHeaderLabel, nDataIncludedInWorksheet, sampleLowerLimit, decimalsUsedForMarkup, colourSigLower, colourSigHigher, useCellBgForMarkup: useCellBgForMarkup);
                                }
                                break;
                            //We need to insert new rows (if the data contains unweighted N(question)) to move the body block down. We will then insert sig. diff. milestones
                            //on the second row within the head block.
                            case FormatReference.SubGroups:
                                // The head height is recorded before the call, because a row
                                // inserted above the body shows up only as head growth.
                                var headRowsBeforeProcedureStarts = excelDataTable.HeadRange.End.Row - excelDataTable.HeadRange.Start.Row + 1;
                                // Each SubGroups call inserts a milestone row after the row it
                                // handles, so only every second row is data. With interleaved N
                                // rows, the pattern is data, milestone, N, so only every third row
                                // is handled.
                                if ((!nDataIncludedInWorksheet && (rowDataCount % 2) == 0) || (nDataIncludedInWorksheet && (rowDataCount % 3) == 0)) {
                                    excelDataTable = ColourCodeSigDiffToSubgroups(excelDataTable, rowDataRange, pivotStructuredDataTables.ContainsKey("std") ? pivotStructuredDataTables["std"] : null, includeSigDiffAcrossGroups, uwNRowHeaderLabel, nDataIncludedInWorksheet, sampleLowerLimit, decimalsUsedForMarkup: decimalsUsedForMarkup);
                                }
                                //If extra rows have been added to accomodate sub-groups excelDataTable func ponters will need to be refreshed
                                var extraRowsAddedInOperation = excelDataTable.HeadRange.End.Row - excelDataTable.HeadRange.Start.Row + 1 - headRowsBeforeProcedureStarts;
                                // On the first body row, a letter row is inserted above it,
                                // pushing it down by one. Skipping ahead by the head growth keeps
                                // currRow on that shifted data row.
                                currRow += extraRowsAddedInOperation;
                                extraRowsAdded += extraRowsAddedInOperation;
                                break;
                            case FormatReference.ReferenceData:
                                // The reference and unweighted-N tables are both required, or rows
                                // are left uncoloured.
                                if (pivotStructuredDataTables.ContainsKey("ref") && pivotStructuredDataTables.ContainsKey("uwn")) {
                                    if (!nDataIncludedInWorksheet || (nDataIncludedInWorksheet && (rowDataCount % 2) == 0)) {
                                        // With interleaved N data, the index is the body row count
                                        // itself, which is even. Without it, the count is doubled:
                                        // body row 3 reads reference rows 6 and 7 and unweighted-N
                                        // row 7.
                                        var refRowIndex = rowDataCount;
                                        if (!nDataIncludedInWorksheet) {
                                            //this is because the ref table and body table have a different structure based on having the uwn column or not
                                            refRowIndex = rowDataCount * 2;
                                        }
                                        ColourCodeComparedToReferenceData(excelDataTable, rowDataRange, pivotStructuredDataTables["ref"].Rows[refRowIndex], pivotStructuredDataTables["ref"].Rows[(refRowIndex) + 1], pivotStructuredDataTables["uwn"].Rows[(refRowIndex) + 1], decimalsUsedForMarkup: decimalsUsedForMarkup, nDataIncludedInWorksheet: nDataIncludedInWorksheet, sampleLowerLimit: sampleLowerLimit, colourSigLower: colourSigLower, colourSigHigher: colourSigHigher, useCellBgForMarkup: useCellBgForMarkup);
                                    }
                                }
                                break;
                            default:
                                // Reached only for a value outside the four declared modes, such
                                // as an integer cast to the enum.
                                throw new System.NotImplementedException("No implementation yet for the given FormatReference");
                        }
                    }
                    rowDataCount++;
                }
            }
            return extraRowsAdded;
        }

        /// <summary>
        /// The new sheet's origin and cursor move ten columns right, so the context block and the
        /// chart's source table start at column 12 instead of column 2.
        /// </summary>
        public ExcelWorksheet AddChartWorksheet(string title, DataTable dataTable, eChartType chartType, DataTableFormatPatterns dataTableFormatPatterns = null, List<DataContextDetail> dataContextInfo = null) {
            ExcelWorksheet worksheet = this.AddWorksheet(title, 8);
            this.WorksheetOrigin = new Point(this.WorksheetOrigin.X, this.WorksheetOrigin.Y + 10);
            this.WorksheetCursor = new Point(this.WorksheetCursor.X, this.WorksheetCursor.Y + 10);
            if (dataContextInfo != null && dataContextInfo.Count > 0) {
                worksheet = this.AddDataContextInfo(worksheet, dataContextInfo);
            }
            this.AddChart(worksheet, dataTable, chartType);

            return ExcelController.Normalise(worksheet, ExcelController.DefaultColWidth, ExcelController.DefaultRowHeight);

        }

        /// <summary>
        /// Moves the cursor eight rows down, renders the table there with merged row labels, and
        /// adds a chart titled with the table's name when it has one. The chart takes its values
        /// from the column to the right of the origin column and its X values from the origin
        /// column.
        /// </summary>
        public ExcelChart AddChart(ExcelWorksheet worksheet, DataTable dataTable, eChartType chartType) {
            this.WorksheetCursor = new Point(this.WorksheetCursor.X + 8, this.WorksheetCursor.Y);
            ExcelAddress catAddress = new ExcelAddress(this.WorksheetCursor.X, this.WorksheetOrigin.Y, this.WorksheetCursor.X, this.WorksheetOrigin.Y);
            worksheet = this.AddDataTable(worksheet, dataTable, true);
            // The chart rows start one row below the table's first row and end at the last
            // rendered row. For example, a table at B10 with three data rows gives values C11:C13
            // and X values B11:B13. This matches the table only when it starts in the origin
            // column with a single header row.
            catAddress = new ExcelAddress(catAddress.Start.Row + 1, catAddress.Start.Column + 1, this.WorksheetCursor.X - 1, catAddress.End.Column + 1);

            ExcelAddress serAddress = new ExcelAddress(catAddress.Start.Row, catAddress.Start.Column - 1, this.WorksheetCursor.X - 1, catAddress.End.Column - 1);
            var chart = worksheet.Drawings.AddChart("chart", chartType);
            if (!string.IsNullOrEmpty(dataTable.TableName)) {
                chart.Title.Text = dataTable.TableName;
            }
            // EPPlus's Series.Add takes the value range first and the X range second.
            chart.Series.Add(catAddress.Address, serAddress.Address);
            return chart;
        }

        /// <summary>
        /// Colours each value cell by its ratio to the total column, using conditional formatting
        /// expressions. Standard deviation rows are left alone. The total column is the one right
        /// after the row-label column. Columns whose sample size is below sampleLowerLimit are not
        /// coloured; instead their N cell gets the Warning style.
        /// </summary>
        public static ExcelDataTable ColourCodeComparedToTotal(ExcelDataTable excelDataTable, ExcelRange rowDataRange, string uwNRowHeaderLabel, bool nDataIncludedInWorksheet, uint sampleLowerLimit = 0, int decimalsUsedForMarkup = -1, double totalLowerBound = -1, bool useCellBgForMarkup = true) {
            if (rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column].Text == "standard deviation") {
                return excelDataTable;
            }
            var coloursByFormula = new Dictionary<string, Color>();
            int totalColOrdinal = rowDataRange.Start.Column + 1;
            var totalColNCellRange = default(ExcelRange);
            //Get total col sample size from total col
            if (string.IsNullOrEmpty(uwNRowHeaderLabel) && nDataIncludedInWorksheet != false) {
                totalColNCellRange = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row + 1, rowDataRange.Start.Column, rowDataRange.Start.Row + 1, rowDataRange.End.Column];
            }
            else {
                using (ExcelRange excelRange = rowDataRange.Worksheet.Cells[excelDataTable.HeadRange.Start.Row, excelDataTable.HeadRange.Start.Column, excelDataTable.BodyRange.End.Row, excelDataTable.BodyRange.End.Column]) {
                    foreach (var excelCell in excelRange) {
                        if (excelCell.Start.Column == excelDataTable.HeadRange.Start.Column && excelCell.Text == uwNRowHeaderLabel) {
                            totalColNCellRange = rowDataRange.Worksheet.Cells[excelCell.Start.Row, rowDataRange.Start.Column, excelCell.Start.Row, rowDataRange.End.Column];
                            break;
                        }
                    }
                }
            }
            double totalColValue = 0;
            //Col Style checking
            var totalColIsInPercent = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, totalColOrdinal].Style.Numberformat.Format.Contains("%");
            var totalColValueResolved = double.TryParse(Convert.ToString(rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, totalColOrdinal].Value), out totalColValue);
            //Col Value Rounding by decimal pattern if applicable
            if (totalColValueResolved && decimalsUsedForMarkup >= 0) {
                // For example, with decimalsUsedForMarkup 1, a percentage 0.4567 rounds to 3
                // digits, giving 0.457, which matches 45.7% as shown.
                totalColValue = Math.Round(totalColValue, (totalColIsInPercent ? 2 : 0) + decimalsUsedForMarkup);
            }
            foreach (var currCell in rowDataRange) {
                //Avoid highligting fixed cols
                if (currCell.Start.Column != rowDataRange.Start.Column && currCell.Start.Column != totalColOrdinal) {
                    if (useCellBgForMarkup) {
                        // With background markup, every colourable cell first gets a neutral grey
                        // fill, so the rule colours stand out against a uniform base.
                        currCell.Style.Fill.PatternType = ExcelFillStyle.Solid;
                        currCell.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.FromArgb(235, 238, 239));
                    }
                    int colSampleSize = 0;
                    //Without an N row the sample size reads as 0, as an unreadable N does
                    var n = totalColNCellRange == null ? null : rowDataRange.Worksheet.Cells[totalColNCellRange.Start.Row, currCell.Start.Column];
                    Int32.TryParse(n?.Text, out colSampleSize);
                    if (colSampleSize >= sampleLowerLimit) {
                        // Rows are coloured only when the total is above totalLowerBound, or the
                        // row is a mean row, and the total is not 0, which would make the ratio
                        // undefined. With the 0.05 bound StatHighlightData passes, a total of 0.03
                        // leaves the row plain.
                        if ((rowDataRange.Worksheet.Cells[currCell.Start.Row, rowDataRange.Start.Column].Text == "mean" || totalColValue > totalLowerBound) && totalColValue != 0) {
                            double currentColValue = 0;
                            //Col Value Rounding by decimal pattern if applicable
                            var currentColValueResolved = double.TryParse(Convert.ToString(currCell.Value), out currentColValue);
                            if (currentColValueResolved) {
                                if (decimalsUsedForMarkup >= 0) {
                                    currentColValue = Math.Round(currentColValue, (totalColIsInPercent ? 2 : 0) + decimalsUsedForMarkup);

                                }
                                // The ratio is fixed into each rule as invariant-culture text. A
                                // value of 1.2 is therefore written "1.2", not "1,2", and every
                                // rule compares a constant.
                                string ratio = (currentColValue / totalColValue).ToString(System.Globalization.CultureInfo.InvariantCulture);
                                // The dictionary is reused across cells, so it is cleared before
                                // this cell's five thresholds are added.
                                coloursByFormula.Clear();
                                // Rules are added from the strictest threshold down. Several can
                                // be true at once: a ratio of 1.2 satisfies ">= 1.1", ">= .9" and
                                // ">= .7".
                                coloursByFormula.Add(ratio + " >= 1.3", System.Drawing.Color.FromArgb(0, 137, 196));
                                coloursByFormula.Add(ratio + " >= 1.1", System.Drawing.Color.FromArgb(67, 198, 255));
                                if (useCellBgForMarkup) {
                                    coloursByFormula.Add(ratio + " >= .9", System.Drawing.Color.FromArgb(244, 249, 251));
                                }
                                else {
                                    coloursByFormula.Add(ratio + " >= .9", System.Drawing.Color.FromArgb(11, 11, 11));
                                }
                                coloursByFormula.Add(ratio + " >= .7", System.Drawing.Color.FromArgb(249, 206, 200));
                                coloursByFormula.Add(ratio + " < .7", System.Drawing.Color.FromArgb(240, 138, 125));
                                foreach (var currPairAddedConditionalFormat in coloursByFormula) {
                                    IExcelConditionalFormattingExpression rule = currCell.ConditionalFormatting.AddExpression();
                                    // Each rule colours the cell background or its font, according
                                    // to the same flag used for the grey base fill.
                                    if (useCellBgForMarkup) {
                                        rule.Style.Fill.PatternType = ExcelFillStyle.Solid;
                                        rule.Style.Fill.BackgroundColor.Color = currPairAddedConditionalFormat.Value;
                                    }
                                    else {

                                        rule.Style.Font.Color.Color = currPairAddedConditionalFormat.Value;
                                    }
                                    rule.Formula = currPairAddedConditionalFormat.Key;
                                }
                            }
                        }
                    }
                    else if (n != null) {
                        // A column below the sample limit gets no colour; instead its N cell is
                        // given the Warning style.
                        ExcelController.Format(n, ExcelController.Styles.Warning);
                    }
                }
            }
            return excelDataTable;
        }

        /// <summary>
        /// Marks each value cell higher or lower than the total column using a significance test
        /// from Formulas. Mean and standard deviation rows are skipped. The N row is found the same
        /// way as for ratio colouring, and cells below the sample limit are handled the same way
        /// too.
        /// </summary>
        private ExcelDataTable ColourCodeSigDiffToTotal(ExcelDataTable excelDataTable, ExcelRange rowDataRange, string uwNRowHeaderLabel, bool nDataIncludedInWorksheet, uint sampleLowerLimit = 0, int decimalsUsedForMarkup = -1, Color? colourSigLower = null, Color? colourSigHigher = null, bool useCellBgForMarkup = true) {
            if (rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column].Text == "mean" || rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column].Text == "standard deviation") {
                return excelDataTable;
            }
            int totalColOrdinal = rowDataRange.Start.Column + 1;
            var totalColNCellRange = default(ExcelRange);
            //Get total col sample size from total col
            if (string.IsNullOrEmpty(uwNRowHeaderLabel) && nDataIncludedInWorksheet != false) {
                totalColNCellRange = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row + 1, rowDataRange.Start.Column, rowDataRange.Start.Row + 1, rowDataRange.End.Column];
            }
            else {
                using (ExcelRange excelRange = rowDataRange.Worksheet.Cells[excelDataTable.HeadRange.Start.Row, excelDataTable.HeadRange.Start.Column, excelDataTable.BodyRange.End.Row, excelDataTable.BodyRange.End.Column]) {
                    foreach (var excelCell in excelRange) {
                        if (excelCell.Start.Column == excelDataTable.HeadRange.Start.Column && excelCell.Text == uwNRowHeaderLabel) {
                            totalColNCellRange = rowDataRange.Worksheet.Cells[excelCell.Start.Row, rowDataRange.Start.Column, excelCell.Start.Row, rowDataRange.End.Column];
                            break;
                        }
                    }
                }
            }
            double totalColValue = 0;
            //Col Style checking
            var totalColIsInPercent = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, totalColOrdinal].Style.Numberformat.Format.Contains("%");
            var totalColValueResolved = double.TryParse(Convert.ToString(rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, totalColOrdinal].Value), out totalColValue);
            //Col Value Rounding by decimal pattern if applicable
            if (totalColValueResolved && decimalsUsedForMarkup >= 0) {
                totalColValue = Math.Round(totalColValue, (totalColIsInPercent ? 2 : 0) + decimalsUsedForMarkup);
            }
            double totalColValueFromPivotDataTable = 0;
            // This parses the total column's N cell. If no N row was found, the null-conditional
            // chain yields null, the parse fails, and the total N stays 0.
            var totalColValueFromPivotDataTableResolved = double.TryParse(totalColNCellRange?.Worksheet.Cells[totalColNCellRange.Start.Row, totalColOrdinal].Text, out totalColValueFromPivotDataTable);
            foreach (var currCell in rowDataRange) {
                //Avoid highligting fixed cols
                if (currCell.Start.Column != rowDataRange.Start.Column && currCell.Start.Column != totalColOrdinal) {
                    if (useCellBgForMarkup) {
                        currCell.Style.Fill.PatternType = ExcelFillStyle.Solid;
                        currCell.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.FromArgb(235, 238, 239));
                    }
                    int colSampleSize = 0;
                    //Without an N row the sample size reads as 0, as an unreadable N does
                    var n = totalColNCellRange == null ? null : rowDataRange.Worksheet.Cells[totalColNCellRange.Start.Row, currCell.Start.Column];
                    Int32.TryParse(n?.Text, out colSampleSize);
                    if (colSampleSize >= sampleLowerLimit) {
                        double currentColValue = 0;
                        //Col Value Rounding by decimal pattern if applicable
                        var currentColValueResolved = double.TryParse(Convert.ToString(currCell.Value), out currentColValue);
                        if (currentColValueResolved) {
                            if (decimalsUsedForMarkup >= 0) {
                                currentColValue = Math.Round(currentColValue, (totalColIsInPercent ? 2 : 0) + decimalsUsedForMarkup);

                            }
                            // Each test gets this cell's value, the total value, this column's N
                            // and the total column's N, in that order.
                            double col1N = colSampleSize;
                            double col1Value = totalColValue;
                            double col2Value = totalColValueFromPivotDataTable;
                            sbyte sigDiffDirection = 0;
                            // Percentage-formatted totals use the test for two percentages, and
                            // other totals the mean-against-total test.
                            if (totalColIsInPercent) {
                                sigDiffDirection = Formulas.Formulas.IndependentSigDiffBetw2Perc(currentColValue, col1Value, col1N, col2Value);
                            }
                            else {

                                sigDiffDirection = Formulas.Formulas.SigDiffBetwMeanAndTotal(currentColValue, col1Value, col1N, col2Value);
                            }
                            // The sign of the result picks the colour. A positive result gets
                            // colourSigHigher, or a light green default. A negative result gets
                            // colourSigLower, or a light red default. Zero leaves the grey base.
                            if (sigDiffDirection > 0) {
                                if (useCellBgForMarkup) {
                                    currCell.Style.Fill.BackgroundColor.SetColor(colourSigHigher == null ? System.Drawing.Color.FromArgb(200, 249, 206) : (System.Drawing.Color)colourSigHigher);
                                }
                                else {
                                    currCell.Style.Font.Color.SetColor(colourSigHigher == null ? System.Drawing.Color.FromArgb(200, 249, 206) : (System.Drawing.Color)colourSigHigher);
                                }
                            }
                            else if (sigDiffDirection < 0) {
                                if (useCellBgForMarkup) {
                                    currCell.Style.Fill.BackgroundColor.SetColor(colourSigLower == null ? System.Drawing.Color.FromArgb(249, 206, 200) : (System.Drawing.Color)colourSigLower);
                                }
                                else {
                                    currCell.Style.Font.Color.SetColor(colourSigLower == null ? System.Drawing.Color.FromArgb(249, 206, 200) : (System.Drawing.Color)colourSigLower);
                                }
                            }
                        }
                    }
                    else if (n != null) {
                        ExcelController.Format(n, ExcelController.Styles.Warning);
                    }
                }
            }
            return excelDataTable;
        }

        /// <summary>
        /// Compares each value cell with every other subgroup column and lists the letters of the
        /// columns it differs from in a milestone row inserted below it. On the first body row, it
        /// also adds a lettered header row. Both insertions grow HeadRange and BodyRange, which
        /// StatHighlightData tracks. Standard deviation rows are skipped.
        /// </summary>
        public static ExcelDataTable ColourCodeSigDiffToSubgroups(ExcelDataTable excelDataTable, ExcelRange rowDataRange, DataTable stdData, bool includeSigDiffAcrossGroups, string uwNRowHeaderLabel, bool nDataIncludedInWorksheet, uint sampleLowerLimit = 0, int decimalsUsedForMarkup = -1) {
            if (rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column].Text == "standard deviation") {
                return excelDataTable;
            }
            DataRow stdRow = null;
            if (stdData != null) {
                // DataRowCollection.Find needs stdData to have a primary key. The lookup key is
                // the row label text.
                stdRow = stdData.Rows.Find(rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column, rowDataRange.End.Row, rowDataRange.Start.Column].Text);
            }
            int totalColOrdinal = rowDataRange.Start.Column + 1;
            var subGroupRowHeadersRange = default(ExcelRange);
            //Check for adding subGroupRowHeadersRange, if so update excelDataTable start row
            if (rowDataRange.Start.Row == excelDataTable.BodyRange.Start.Row) {
                rowDataRange.Worksheet.InsertRow(rowDataRange.Start.Row, 1, 0);
                rowDataRange = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row + 1, rowDataRange.Start.Column, rowDataRange.End.Row + 1, rowDataRange.End.Column];
                excelDataTable.HeadRange = rowDataRange.Worksheet.Cells[excelDataTable.HeadRange.Start.Row, excelDataTable.HeadRange.Start.Column, excelDataTable.HeadRange.End.Row + 1, excelDataTable.HeadRange.End.Column];
                excelDataTable.BodyRange = rowDataRange.Worksheet.Cells[excelDataTable.BodyRange.Start.Row + 1, excelDataTable.BodyRange.Start.Column, excelDataTable.BodyRange.End.Row + 1, excelDataTable.BodyRange.End.Column];
                // Lettering starts two columns right of the head's first column, skipping the
                // label and total columns.
                subGroupRowHeadersRange = rowDataRange.Worksheet.Cells[excelDataTable.HeadRange.End.Row, excelDataTable.HeadRange.Start.Column + 2, excelDataTable.HeadRange.End.Row, excelDataTable.HeadRange.End.Column];
                int currSubGroupRHCol = 0;
                for (int subGroupColOrdinal = subGroupRowHeadersRange.Start.Column; subGroupColOrdinal <= subGroupRowHeadersRange.End.Column; subGroupColOrdinal++) {
                    rowDataRange.Worksheet.Cells[subGroupRowHeadersRange.Start.Row, subGroupColOrdinal].Style.Font.Color.SetColor(System.Drawing.Color.FromArgb(255, 255, 255));
                    rowDataRange.Worksheet.Cells[subGroupRowHeadersRange.Start.Row, subGroupColOrdinal].Style.Fill.PatternType = ExcelFillStyle.Solid;
                    rowDataRange.Worksheet.Cells[subGroupRowHeadersRange.Start.Row, subGroupColOrdinal].Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.FromArgb(0, 137, 196));
                    // Letters count up from index 0 in column order. The milestone notes later use
                    // the same offset, so each listed letter matches the one above its column.
                    rowDataRange.Worksheet.Cells[subGroupRowHeadersRange.Start.Row, subGroupColOrdinal].Value = StringController.IndexToAlphabetic(currSubGroupRHCol);
                    currSubGroupRHCol++;
                }
            }
            // We add an additional row to put the sig. diff milestones in
            rowDataRange.Worksheet.InsertRow(rowDataRange.Start.Row + 1, 1, 1);
            excelDataTable.BodyRange = rowDataRange.Worksheet.Cells[excelDataTable.BodyRange.Start.Row, excelDataTable.BodyRange.Start.Column, excelDataTable.BodyRange.End.Row + 1, excelDataTable.BodyRange.End.Column];
            ExcelRange totalColNCellRange = null;
            //Get total col sample size from total col
            if (string.IsNullOrEmpty(uwNRowHeaderLabel) && nDataIncludedInWorksheet != false) {
                totalColNCellRange = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row + 2, rowDataRange.Start.Column, rowDataRange.Start.Row + 2, rowDataRange.End.Column];
            }
            else {
                using (ExcelRange excelRange = rowDataRange.Worksheet.Cells[excelDataTable.HeadRange.Start.Row, excelDataTable.HeadRange.Start.Column, excelDataTable.BodyRange.End.Row, excelDataTable.BodyRange.End.Column]) {
                    foreach (var excelCell in excelRange) {
                        if (excelCell.Start.Column == excelDataTable.HeadRange.Start.Column && excelCell.Text == uwNRowHeaderLabel) {
                            totalColNCellRange = rowDataRange.Worksheet.Cells[excelCell.Start.Row, rowDataRange.Start.Column, excelCell.Start.Row, rowDataRange.End.Column];
                            break;
                        }
                    }
                }
            }
            // Sig. diff Milestone string
            string sigDiffTestStr = null;
            foreach (var currCell in rowDataRange) {
                //Avoid highligting fixed cols
                if (currCell.Start.Column != rowDataRange.Start.Column && currCell.Start.Column != totalColOrdinal) {
                    int colSampleSize = 0;
                    //Without an N row the sample size reads as 0, as an unreadable N does
                    var n = totalColNCellRange == null ? null : rowDataRange.Worksheet.Cells[totalColNCellRange.Start.Row, currCell.Start.Column];
                    Int32.TryParse(n?.Text, out colSampleSize);
                    if (colSampleSize >= sampleLowerLimit) {
                        double currValue = 0;
                        double refValue = 0;
                        //Ref stats
                        if (stdRow != null) {
                            double.TryParse(Convert.ToString(stdRow[currCell.Start.Column - rowDataRange.Start.Column]), out refValue);
                        }
                        //Col Value
                        var currCellValueResolved = double.TryParse(Convert.ToString(currCell.Value), out currValue);
                        if (currCellValueResolved) {
                            //Is the column 1 or 2?
                            var col1Start = excelDataTable.HeadRange.Start.Column + 2;
                            var col1End = excelDataTable.HeadRange.Start.Column + 2;
                            // The grouping row sits four rows above the last head row, or five
                            // when the row above the last head row is a weighted-N row. "N
                            // (question, weighted)" contains " weighted", but the unweighted
                            // labels do not.
                            var siglevelrow = excelDataTable.HeadRange.End.Row - 4 - (rowDataRange.Worksheet.Cells[excelDataTable.HeadRange.End.Row - 1, excelDataTable.HeadRange.Start.Column].Text.Contains(" weighted") ? 1 : 0);
                            if (siglevelrow >= excelDataTable.HeadRange.Start.Row) {
                                if (!string.IsNullOrWhiteSpace(rowDataRange.Worksheet.Cells[siglevelrow, currCell.Start.Column].Text)) { sigDiffTestStr = rowDataRange.Worksheet.Cells[siglevelrow, currCell.Start.Column].Text; }
                                // This scans the grouping row left to right. Cells carrying the
                                // group name, and blank cells, extend the run from col1Start to
                                // col1End. A different name ends the scan once it lies past the
                                // current cell; otherwise it restarts the run. The result is the
                                // run of the group that contains this cell.
                                foreach (var headerSelection in rowDataRange.Worksheet.Cells[siglevelrow, excelDataTable.HeadRange.Start.Column + 2, siglevelrow, excelDataTable.HeadRange.End.Column]) {
                                    if (headerSelection.Text == sigDiffTestStr) {
                                        if (col1Start == excelDataTable.HeadRange.Start.Column + 2) {
                                            col1Start = headerSelection.Start.Column;
                                        }
                                        col1End = headerSelection.End.Column;
                                        continue;
                                    }
                                    if (string.IsNullOrEmpty(headerSelection.Text) && col1Start > excelDataTable.HeadRange.Start.Column) {
                                        col1End = headerSelection.End.Column;
                                        continue;
                                    }
                                    else if (headerSelection.End.Column > currCell.End.Column) {
                                        break;
                                    }
                                    col1Start = excelDataTable.HeadRange.Start.Column + 2;
                                    col1End = excelDataTable.HeadRange.Start.Column + 2;
                                }
                            }
                            // The current cell's format decides the percentage handling for both
                            // sides of every comparison in this row.
                            var col1IsPerc = false;
                            if (currCell.Style.Numberformat.Format.Contains("%")) {
                                col1IsPerc = true;
                            }
                            if (decimalsUsedForMarkup >= 0) {
                                currValue = Math.Round(currValue, (col1IsPerc ? 2 : 0) + decimalsUsedForMarkup);
                            }
                            double col1N = colSampleSize;
                            // Despite its name, this range spans the whole row, so every column
                            // can serve as the second side of a comparison.
                            var sigDiffIndicatorCell = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column, rowDataRange.Start.Row, rowDataRange.End.Column];
                            // Notes for the current cell go in the milestone row directly below
                            // it. They are cleared and restyled before the letters are gathered.
                            var sigDiffIndicatorNotesCell = rowDataRange.Worksheet.Cells[rowDataRange.Start.Row + 1, currCell.Start.Column];
                            sigDiffIndicatorNotesCell.Value = "";
                            sigDiffIndicatorNotesCell.Style.Font.Color.SetColor(System.Drawing.Color.FromArgb(0, 137, 196));
                            sigDiffIndicatorNotesCell.Style.Fill.PatternType = ExcelFillStyle.Solid;
                            sigDiffIndicatorNotesCell.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.FromArgb(235, 238, 239));
                            string col2IndexAlphabetic = null;
                            string col2SigDiffTestStr = null;
                            foreach (var col2Cell in sigDiffIndicatorCell) {
                                if (col2Cell.Start.Column != rowDataRange.Start.Column && col2Cell.Start.Column != totalColOrdinal) {
                                    var col2Start = excelDataTable.HeadRange.Start.Column + 2;
                                    var col2End = excelDataTable.HeadRange.Start.Column + 2;
                                    // The same run search is done for the compared column, so
                                    // group membership can be checked by comparing the two spans.
                                    if (siglevelrow >= excelDataTable.HeadRange.Start.Row) {
                                        if (!string.IsNullOrWhiteSpace(rowDataRange.Worksheet.Cells[siglevelrow, col2Cell.Start.Column].Text)) { col2SigDiffTestStr = rowDataRange.Worksheet.Cells[siglevelrow, col2Cell.Start.Column].Text; }
                                        foreach (var headerSelection in rowDataRange.Worksheet.Cells[siglevelrow, excelDataTable.HeadRange.Start.Column + 2, siglevelrow, excelDataTable.HeadRange.End.Column]) {
                                            if (headerSelection.Text == col2SigDiffTestStr) {
                                                if (col2Start == excelDataTable.HeadRange.Start.Column + 2) {
                                                    col2Start = headerSelection.Start.Column;
                                                }
                                                col2End = headerSelection.End.Column;
                                                continue;
                                            }
                                            if (string.IsNullOrEmpty(headerSelection.Text) && col2Start > excelDataTable.HeadRange.Start.Column) {
                                                col2End = headerSelection.End.Column;
                                                continue;
                                            }
                                            else if (headerSelection.End.Column > col2Cell.End.Column) {
                                                break;
                                            }
                                            col2Start = excelDataTable.HeadRange.Start.Column + 2;
                                            col2End = excelDataTable.HeadRange.Start.Column + 2;
                                        }
                                    }
                                    //Verify statistics are available for this cell
                                    int col2SampleSize = 0;
                                    // The compared column must also meet the sample limit. If no N
                                    // row was found, its sample size stays 0.
                                    var col2NCellRange = totalColNCellRange == null ? null : rowDataRange.Worksheet.Cells[totalColNCellRange.Start.Row, col2Cell.Start.Column];
                                    Int32.TryParse(col2NCellRange?.Text, out col2SampleSize);
                                    if (col2SampleSize >= sampleLowerLimit) {
                                        double col2CellValue = 0;
                                        double statsRef = 0;
                                        // stdData columns are read by the same offset from the
                                        // row's first column as the worksheet cells.
                                        if (stdRow != null) {
                                            double.TryParse(Convert.ToString(stdRow[col2Cell.Start.Column - rowDataRange.Start.Column]), out statsRef);
                                        }
                                        var col2CellValueResolved = double.TryParse(Convert.ToString(col2Cell.Value), out col2CellValue);
                                        if (col2CellValueResolved) {
                                            if (decimalsUsedForMarkup >= 0) {
                                                col2CellValue = Math.Round(col2CellValue, (col1IsPerc ? 2 : 0) + decimalsUsedForMarkup);
                                            }
                                            double col1Value = currValue;
                                            double col2Value = col2CellValue;
                                            double col2N = col2SampleSize;
                                            sbyte sigDiffDirection = 0;
                                            // Means are always tested, using the
                                            // standard-deviation values. Percentages in the same
                                            // group use the independent test. Percentages across
                                            // groups are tested only with
                                            // includeSigDiffAcrossGroups, using the dependent
                                            // test.
                                            if (!col1IsPerc) {
                                                sigDiffDirection = Formulas.Formulas.IndependentSigDiffBetw2Means(col1Value, col2Value, col1N, col2N, refValue, statsRef);
                                            }
                                            else {
                                                if (col2Start == col1Start && col2End == col1End) {
                                                    sigDiffDirection = Formulas.Formulas.IndependentSigDiffBetw2Perc(col1Value, col2Value, col1N, col2N);
                                                }
                                                else if (includeSigDiffAcrossGroups) {
                                                    sigDiffDirection = Formulas.Formulas.DependentSigDiffBetw2Perc(col1Value, col2Value, col1N, col2N);
                                                }
                                            }
                                            if (sigDiffDirection != 0) {
                                                // Subtracting 2 drops the label and total columns,
                                                // so the first subgroup column gets the first
                                                // letter.
                                                col2IndexAlphabetic = StringController.IndexToAlphabetic(col2Cell.Start.Column - rowDataRange.Start.Column - 2);
                                                sigDiffIndicatorNotesCell.Value = Convert.ToString(sigDiffIndicatorNotesCell.Value) + "," + col2IndexAlphabetic;
                                            }
                                        }
                                    }
                                }
                            }
                            // Letters are appended with a leading comma, so ",A,C" is trimmed to
                            // "A,C".
                            sigDiffIndicatorNotesCell.Value = Convert.ToString(sigDiffIndicatorNotesCell.Value).Trim(',');
                        }
                    }
                    else if (n != null) {
                        ExcelController.Format(n, ExcelController.Styles.Warning);
                    }
                }
            }
            return excelDataTable;
        }

        /// <summary>
        /// Marks percentage cells that differ from reference data, using three aligned DataRows:
        /// reference percentages, reference sample sizes and current sample sizes. Mean and
        /// standard deviation rows are skipped.
        /// </summary>
        public static ExcelDataTable ColourCodeComparedToReferenceData(ExcelDataTable excelDataTable, ExcelRange rowDataRange, DataRow refRow, DataRow uwnRefRow, DataRow uwnRow, int decimalsUsedForMarkup = -1, bool nDataIncludedInWorksheet = false, uint sampleLowerLimit = 0, Color? colourSigLower = null, Color? colourSigHigher = null, bool useCellBgForMarkup = true) {
            // Math.Round accepts at most 15 digits, and percentages add 2, so 13 is the largest
            // value that still works.
            if (decimalsUsedForMarkup > 13) {
                decimalsUsedForMarkup = 13;
            }
            if (rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column].Text == "mean" || rowDataRange.Worksheet.Cells[rowDataRange.Start.Row, rowDataRange.Start.Column].Text == "standard deviation") {
                return excelDataTable;
            }
            // This ordinal moves with the cell loop, so each cell reads the DataRow column at its
            // own offset from the row's first column.
            int rowPrimaryKeyOrdinal = rowDataRange.Start.Column;
            foreach (var currCell in rowDataRange) {
                // Only percentage-formatted cells are tested, which normally leaves out the label
                // column.
                if (currCell.Style.Numberformat.Format.Contains("%")) {
                    if (useCellBgForMarkup) {
                        currCell.Style.Fill.PatternType = ExcelFillStyle.Solid;
                        currCell.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.FromArgb(235, 238, 239));
                    }
                    double currPerc = 0;
                    if (double.TryParse(Convert.ToString(currCell.Value), out currPerc)) {
                        if (decimalsUsedForMarkup >= 0) {
                            currPerc = Math.Round(currPerc, 2 + decimalsUsedForMarkup);
                        }
                        //Verify statistics are available for this cell
                        double currN = uwnRow[rowPrimaryKeyOrdinal - rowDataRange.Start.Column] == DBNull.Value ? 0 : Math.Round(Convert.ToDouble(uwnRow[rowPrimaryKeyOrdinal - rowDataRange.Start.Column]));
                        double refCellPerc = refRow[rowPrimaryKeyOrdinal - rowDataRange.Start.Column] == DBNull.Value ? 0 : Convert.ToDouble(refRow[rowPrimaryKeyOrdinal - rowDataRange.Start.Column]);
                        if (decimalsUsedForMarkup >= 0) {
                            refCellPerc = Math.Round(refCellPerc, 2 + decimalsUsedForMarkup);
                        }
                        double refCellN = uwnRefRow[rowPrimaryKeyOrdinal - rowDataRange.Start.Column] == DBNull.Value ? 0 : Math.Round(Convert.ToDouble(uwnRefRow[rowPrimaryKeyOrdinal - rowDataRange.Start.Column]));
                        // The sign of the dependent percentage test picks the higher or lower
                        // colour, with the same defaults as the total comparison.
                        sbyte isCellDifferent = Formulas.Formulas.DependentSigDiffBetw2Perc(currPerc, refCellPerc, currN, refCellN);
                        if (isCellDifferent > 0) {
                            if (useCellBgForMarkup) {
                                currCell.Style.Fill.BackgroundColor.SetColor(colourSigHigher == null ? System.Drawing.Color.FromArgb(200, 249, 206) : (System.Drawing.Color)colourSigHigher);
                            }
                            else {
                                currCell.Style.Font.Color.SetColor(colourSigHigher == null ? System.Drawing.Color.FromArgb(200, 249, 206) : (System.Drawing.Color)colourSigHigher);
                            }
                        }
                        else if (isCellDifferent < 0) {
                            if (useCellBgForMarkup) {
                                currCell.Style.Fill.BackgroundColor.SetColor(colourSigLower == null ? System.Drawing.Color.FromArgb(249, 206, 200) : (System.Drawing.Color)colourSigLower);
                            }
                            else {
                                currCell.Style.Font.Color.SetColor(colourSigLower == null ? System.Drawing.Color.FromArgb(249, 206, 200) : (System.Drawing.Color)colourSigLower);
                            }
                        }
                    }
                }
                ++rowPrimaryKeyOrdinal;
            }
            return excelDataTable;
        }

        /// <summary>
        /// With worksheets present, the package is saved and disposed, and the file is handed to
        /// FileSystemController.Download with the delete flag. An empty workbook is only disposed
        /// and never offered. Either way, the package can't be used afterwards.
        /// </summary>
        public void Download(bool deleteFile = false) {
            if (this.ExcelPackage.Workbook.Worksheets.Count > 0) {
                this.ExcelPackage.Save();
                this.ExcelPackage.Dispose();
                FileSystemController.Download(this.ExcelFile.FullName, deleteFile);
            }
            else {
                this.ExcelPackage.Dispose();
            }
        }

        /// <summary>
        /// Reads a worksheet range into a DataTable whose columns all hold strings. The first row
        /// of the range supplies the column names and the later rows supply the values. An unknown
        /// worksheet name returns an empty, unnamed table.
        /// </summary>
        public DataTable GetDataTableFromWorksheet(string worksheetName, string dataTableAddress = null, bool stopOnEmptyRow = false) {
            bool isValidWorksheetName = false;
            // Names are compared with ==, so the match is exact and case-sensitive.
            foreach (var worksheet in ExcelPackage.Workbook.Worksheets) {
                if (worksheet.Name == worksheetName) {
                    isValidWorksheetName = true;
                }
            }
            DataTable outputtedResults = new DataTable();
            if (isValidWorksheetName) {
                outputtedResults.TableName = worksheetName;
                var worksheet = ExcelPackage.Workbook.Worksheets[worksheetName];
                // Without an address, the bounding box of the cells that hold values is used.
                var dataTableExcelRange = worksheet.Cells[dataTableAddress ?? UsedRangeAddress(worksheet)];
                // This counts the rows below the header row. A range of rows 1 to 10 yields up to
                // 9 data rows.
                var maxNumOfRows = (dataTableExcelRange.End.Row - dataTableExcelRange.Start.Row);
                int colOrdinal = 0;
                int rowOrdinal = dataTableExcelRange.Start.Row;
                int colOrigin = dataTableExcelRange.Start.Column;
                // Range cells enumerate row by row. Cells on the first row become columns, and the
                // first cell from a later row stops the header read.
                foreach (var excelCell in dataTableExcelRange) {
                    if (excelCell.Start.Row == dataTableExcelRange.Start.Row) {
                        // A header cell with no value ends the read, returning only the columns
                        // found so far and no rows. Repeated header names make Columns.Add throw.
                        if (excelCell.Value == null || string.IsNullOrEmpty(excelCell.Value.ToString())) {
                            return outputtedResults;
                        }
                        else {
                            outputtedResults.Columns.Add(excelCell.Value.ToString());
                        }
                    }
                    else {
                        // Data rows start one row below the header row.
                        rowOrdinal++;
                        break;
                    }
                }
                var skipEmptyRow = false;
                // Every pass adds a row before reading its cells. With stopOnEmptyRow, the pass
                // after an all-null row stops the loop. For example, data, data, empty, data keeps
                // the first two rows.
                for (int rowCount = 0; rowCount < maxNumOfRows; rowCount++) {
                    if (stopOnEmptyRow) {
                        if (skipEmptyRow) {
                            break;
                        }
                    }
                    var newRow = outputtedResults.NewRow();
                    outputtedResults.Rows.Add(newRow);
                    colOrdinal = 0;
                    skipEmptyRow = true;
                    foreach (DataColumn col in outputtedResults.Columns) {
                        // Cells are addressed by worksheet row and column, offset by the range's
                        // first column. Null cells stay DBNull, and other values are stored as
                        // their ToString text.
                        var rowItem = dataTableExcelRange[rowCount + rowOrdinal, col.Ordinal + colOrigin];
                        if (rowItem.Value != null) {
                            outputtedResults.Rows[outputtedResults.Rows.Count - 1][colOrdinal] = rowItem.Value.ToString();
                            skipEmptyRow = false;
                        }
                        colOrdinal++;
                    }
                }
                // The empty row that triggered the stop was already added, so it is removed here.
                if (stopOnEmptyRow) {
                    if (skipEmptyRow) {
                        outputtedResults.Rows.RemoveAt(outputtedResults.Rows.Count - 1);
                    }
                }
            }
            return outputtedResults;
        }

        /// <summary>
        /// Same reading as the name overload, choosing the worksheet by zero-based position. An
        /// index past the end returns an empty, unnamed table.
        /// </summary>
        public DataTable GetDataTableFromWorksheet(uint worksheetIndex, string dataTableAddress = null, bool stopOnEmptyRow = false) {
            bool isValidWorksheetIndex = false;
            if (ExcelPackage.Workbook.Worksheets.Count > worksheetIndex) {
                isValidWorksheetIndex = true;
            }
            DataTable outputtedResults = new DataTable();
            if (isValidWorksheetIndex) {
                var worksheet = ExcelPackage.Workbook.Worksheets.ElementAt((int)worksheetIndex);
                outputtedResults.TableName = worksheet.Name;
                var dataTableExcelRange = worksheet.Cells[dataTableAddress ?? UsedRangeAddress(worksheet)];
                var maxNumOfRows = (dataTableExcelRange.End.Row - dataTableExcelRange.Start.Row);
                int colOrdinal = 0;
                int rowOrdinal = dataTableExcelRange.Start.Row;
                int colOrigin = dataTableExcelRange.Start.Column;
                foreach (var excelCell in dataTableExcelRange) {
                    if (excelCell.Start.Row == dataTableExcelRange.Start.Row) {
                        if (excelCell.Value == null || string.IsNullOrEmpty(excelCell.Value.ToString())) {
                            return outputtedResults;
                        }
                        else {
                            outputtedResults.Columns.Add(excelCell.Value.ToString());
                        }
                    }
                    else {
                        rowOrdinal++;
                        break;
                    }
                }
                var skipEmptyRow = false;
                for (int rowCount = 0; rowCount < maxNumOfRows; rowCount++) {
                    if (stopOnEmptyRow) {
                        if (skipEmptyRow) {
                            break;
                        }
                    }
                    var newRow = outputtedResults.NewRow();
                    outputtedResults.Rows.Add(newRow);
                    colOrdinal = 0;
                    skipEmptyRow = true;
                    foreach (DataColumn col in outputtedResults.Columns) {
                        var rowItem = dataTableExcelRange[rowCount + rowOrdinal, col.Ordinal + colOrigin];
                        if (rowItem.Value != null) {
                            outputtedResults.Rows[outputtedResults.Rows.Count - 1][colOrdinal] = rowItem.Value.ToString();
                            skipEmptyRow = false;
                        }
                        colOrdinal++;
                    }
                }
                if (stopOnEmptyRow) {
                    if (skipEmptyRow) {
                        outputtedResults.Rows.RemoveAt(outputtedResults.Rows.Count - 1);
                    }
                }
            }
            return outputtedResults;
        }

        //The range of the cells that hold values (Dimension also counts formatted columns); A1 on an empty worksheet.
        private static string UsedRangeAddress(ExcelWorksheet worksheet) {
            // Every stored cell is scanned. Values at B2 and D10 give "B2:D10", even when other
            // cells in that box are empty.
            var cells = worksheet.Cells.Where(cell => cell.Value != null).ToList();
            if (cells.Count == 0) {
                return "A1";
            }
            return ExcelCellBase.GetAddress(cells.Min(cell => cell.Start.Row), cells.Min(cell => cell.Start.Column), cells.Max(cell => cell.End.Row), cells.Max(cell => cell.End.Column));
        }

        /// <summary>
        /// Saves only when the workbook has worksheets, but always disposes the package. It returns
        /// the FileInfo, which stays usable after the package is gone.
        /// </summary>
        public FileInfo SaveToFile() {
            if (this.ExcelPackage.Workbook.Worksheets.Count > 0) {
                this.ExcelPackage.Save();
            }
            this.ExcelPackage.Dispose();
            return this.ExcelFile;
        }

        public void DeleteFile() {
            // FileInfo.Delete does nothing when the file is absent.
            this.ExcelFile.Delete();
        }
        /// <summary>
        /// Records where AddDataTable placed a table's parts, so later passes and cursor moves can
        /// find them by worksheet address.
        /// </summary>
        public class ExcelDataTable {

            #region Properties

            /// <summary>
            /// Covers the rendered header rows and any N rows that follow them. It is null when
            /// headers were not rendered.
            /// </summary>
            public ExcelRange HeadRange { get; set; }

            /// <summary>
            /// Covers the rows after HeadRange, or the whole block when there is no head. It is
            /// null when no rows follow the head.
            /// </summary>
            public ExcelRange BodyRange { get; set; }

            public ExcelRange FootRange { get; set; }

            #endregion
        }

        /// <summary>
        /// Per-table formatting rules that AddDataTable reads. The constructor creates every list
        /// empty, so an empty list means "use the defaults" rather than a missing value.
        /// </summary>
        public class DataTableFormatPatterns {

            #region Properties

            /// <summary>
            /// Number formats for value columns, indexed by worksheet column offset after the label
            /// column and wrapping around when there are more columns than entries.
            /// </summary>
            public List<string> ColsFormatPattern { get; set; }

            /// <summary>
            /// Row formats for N rows in the head. An empty entry falls back to the column format.
            /// </summary>
            public List<string> HeadRowsFormatPattern { get; set; }

            /// <summary>
            /// Row formats for ordinary body rows, indexed by body position and wrapping around
            /// when there are more rows than entries.
            /// </summary>
            public List<string> BodyRowsFormatPattern { get; set; }

            /// <summary>
            /// Row formats for the statistic rows and every row after the first of them.
            /// </summary>
            public List<string> FootRowsFormatPattern { get; set; }

            /// <summary>
            /// Worksheet widths per DataColumn ordinal. Any non-empty list also turns off the label
            /// column's autofit and its width of 30.
            /// </summary>
            public List<uint> ColSpanPattern { get; set; }

            public DataTableFormatPatterns() {
                this.ColsFormatPattern = new List<string>();
                this.HeadRowsFormatPattern = new List<string>();
                this.BodyRowsFormatPattern = new List<string>();
                this.FootRowsFormatPattern = new List<string>();
                this.ColSpanPattern = new List<uint>();
            }

            #endregion
        }

        /// <summary>
        /// Selects which colouring pass StatHighlightData runs: ratio to total, significance
        /// against total, subgroup comparisons, or reference data.
        /// </summary>
        public enum FormatReference {
            Total,
            TotalSigDiff,
            SubGroups,
            ReferenceData,
        }

    }
}
