/*
 * Creates and styles EPPlus workbooks for reports. Create opens a package, optionally seeded from
 * a template, and fills in its document properties. Format applies one of the Styles presets to a
 * cell range, with optional font and colour overrides. Normalise then replaces default column
 * widths and row heights across the used area, so it only has an effect once cells hold data.
 * Header rows formatted with ThHorizontal are flagged with CustomHeight, which makes Normalise
 * leave their height alone.
 */
using System.Drawing;
using System.IO;
using OfficeOpenXml;
using OfficeOpenXml.Style;

namespace Sylanix.Spreadsheets {
    /// <summary>
    /// Contains functionality for the creation of Excel .xlsx files.
    /// </summary>
    public static class ExcelController {
        //default setting in reports
        private const string FileAuthor = "northwind-reports";
        private const int MAX_SHEET_NAME_LENGTH = 31; //this is hard coded into EPPlus and cannot be exceeded

        #region defaults

        //these are the defaults in EPPlus
        internal const double DefaultColWidth = 9;
        /// <summary>
        /// Normalise compares rows against the worksheet's own DefaultRowHeight, not this constant,
        /// so a row at the sheet default of 15 becomes 15.5 when defaults are passed.
        /// </summary>
        internal const double DefaultRowHeight = 15.5;
        //workshop steering committee preference
        internal const string DefaultFontName = "Trebuchet MS";

        #endregion defaults

        #region Formatting styles
        /// <summary>
        /// legacy mappings of styles to excel
        /// </summary>
        public enum Styles {
            Body,
            Context,
            Em,
            Warning,
            /// <summary>
            /// TdNumerical is the only style that reads Format's numberFormat argument.
            /// </summary>
            TdNumerical,
            ThVertical,
            ThHorizontal
        }

        /// <summary>
        /// updates EPPlus defaults to some more suitable sizes
        /// </summary>
        /// <param name="worksheet"></param>
        /// <param name="colWidth">Natural units</param>
        /// <param name="rowHeight">Pixels</param>
        public static ExcelWorksheet Normalise(ExcelWorksheet worksheet,
            double colWidth = DefaultColWidth, double rowHeight = DefaultRowHeight) {

            // Dimension is null when the sheet has no cells, so an empty sheet comes back
            // unchanged and End is never read on null.
            if (worksheet.Dimension == null) {
                return worksheet;
            }
            for (var col = 1; col <= worksheet.Dimension.End.Column; col++) {
                // Only columns still exactly at the sheet default are resized, so widths set
                // earlier survive this pass.
                if (worksheet.Column(col).Width == worksheet.DefaultColWidth) {
                    worksheet.Column(col).Width = colWidth;
                }
            }

            for (var row = 1; row <= worksheet.Dimension.End.Row; row++) {
                // Rows flagged CustomHeight keep their height even when it equals the default,
                // which protects ThHorizontal header rows formatted by Format.
                if (worksheet.Row(row).Height == worksheet.DefaultRowHeight && !worksheet.Row(row).CustomHeight) {
                    worksheet.Row(row).Height = rowHeight;
                }
            }

            // The same instance is returned so calls can be chained.
            return worksheet;
        }

        /// <summary>
        /// creates a an ExcelPackage with some useful default values
        /// </summary>
        /// <param name="title"></param>
        /// <param name="newFile"></param>
        /// <param name="templateFile"></param>
        /// <returns></returns>
        public static ExcelPackage Create(string title, FileInfo newFile, FileInfo templateFile = null) {
            // With a template, the package starts from the template's contents and is bound to
            // newFile as its output.
            var excelPackage = templateFile == null ? new ExcelPackage(newFile) : new ExcelPackage(newFile, templateFile);

            // The title also serves as the subject, and FileAuthor fills both the author and
            // company fields.
            excelPackage.Workbook.Properties.Title = title;
            excelPackage.Workbook.Properties.Subject = title;
            excelPackage.Workbook.Properties.Author = FileAuthor;
            excelPackage.Workbook.Properties.Company = FileAuthor;

            return excelPackage;
        }

        /// <summary>
        /// based on a pre-defined style, apply formatting to an ExcelRange
        /// </summary>
        /// <param name="excelRange">range of cells to format</param>
        /// <param name="style">format style to be used</param>
        /// <param name="numberFormat">overrides default number format specified in style for numeric cells</param>
        /// <param name="fontSize"></param>
        /// <param name="fontName"></param>
        /// <param name="fontColour"></param>
        /// <param name="backgroundColour"></param>
        public static void Format(ExcelRange excelRange, Styles style,
            string numberFormat = "0", int fontSize = 0, string fontName = null,
            Color? fontColour = null, Color? backgroundColour = null) {

            // A null, empty or whitespace font name falls back to DefaultFontName, and the font
            // name is set whatever style is chosen.
            if (string.IsNullOrWhiteSpace(fontName)) {
                fontName = DefaultFontName;
            }

            excelRange.Style.Font.Name = fontName;

            // A positive fontSize wins; otherwise 8 is used only when the range has no size yet,
            // so with fontSize 0 a range already at 11 stays at 11.
            if (fontSize > 0) {
                excelRange.Style.Font.Size = fontSize;
            } else if (excelRange.Style.Font.Size == 0) {
                excelRange.Style.Font.Size = 8;
            }

            // Each case sets only its own properties and leaves the others as they were, so
            // successive calls layer, for example Body then Em gives right-aligned, top-aligned
            // italic text.
            switch (style) {
                case Styles.Body:
                    excelRange.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right;
                    excelRange.Style.VerticalAlignment = ExcelVerticalAlignment.Top;

                    if (fontColour.HasValue) {
                        excelRange.Style.Font.Color.SetColor(fontColour.Value);
                    } else {
                        // Body always sets a font colour, black unless fontColour is given.
                        excelRange.Style.Font.Color.SetColor(Color.FromArgb(0, 0, 0));
                    }

                    break;
                case Styles.Context:
                    excelRange.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left;
                    // The number format "@" is Excel's text format, so cell values are shown as
                    // entered.
                    excelRange.Style.Numberformat.Format = "@";
                    excelRange.Style.Fill.PatternType = ExcelFillStyle.Solid;

                    if (backgroundColour.HasValue) {
                        excelRange.Style.Fill.BackgroundColor.SetColor(backgroundColour.Value);
                    } else {
                        // Without overrides, Context gives white text on a solid blue fill.
                        excelRange.Style.Fill.BackgroundColor.SetColor(Color.FromArgb(0, 137, 196));
                    }

                    if (fontColour.HasValue) {
                        excelRange.Style.Font.Color.SetColor(fontColour.Value);
                    } else {
                        excelRange.Style.Font.Color.SetColor(Color.FromArgb(255, 255, 255));
                    }
                    break;
                case Styles.Em:
                    // Em ignores fontColour and backgroundColour.
                    excelRange.Style.Font.Italic = true;
                    break;
                case Styles.Warning:
                    excelRange.Style.Font.Bold = true;

                    if (fontColour.HasValue) {
                        excelRange.Style.Font.Color.SetColor(fontColour.Value);
                    } else {
                        excelRange.Style.Font.Color.SetColor(Color.FromArgb(247, 4, 4));
                    }

                    break;
                case Styles.TdNumerical:
                    // With the default "0", numbers display as whole numbers, rounding any
                    // decimals.
                    excelRange.Style.Numberformat.Format = numberFormat;
                    break;
                case Styles.ThVertical:
                    excelRange.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left;
                    excelRange.Style.Numberformat.Format = "@";
                    break;
                case Styles.ThHorizontal:
                    excelRange.Style.Font.Bold = true;
                    excelRange.Style.Numberformat.Format = "@";
                    excelRange.Style.WrapText = true;

                    // Only the row of the range's first cell is flagged, so in a multi-row range
                    // the rows below it can still be resized by Normalise.
                    ExcelCellAddress rowNum = excelRange.Start;
                    excelRange.Worksheet.Row(rowNum.Row).CustomHeight = true;

                    if (fontColour.HasValue) {
                        excelRange.Style.Font.Color.SetColor(fontColour.Value);
                    } else {
                        excelRange.Style.Font.Color.SetColor(Color.FromArgb(0, 137, 196));
                    }

                    // The fill is changed only when a backgroundColour is given; otherwise any
                    // existing fill stays.
                    if (backgroundColour.HasValue) {
                        excelRange.Style.Fill.PatternType = ExcelFillStyle.Solid;
                        excelRange.Style.Fill.BackgroundColor.SetColor(backgroundColour.Value);
                    }

                    break;
            }
        }
        #endregion Formatting styles
    }
}
