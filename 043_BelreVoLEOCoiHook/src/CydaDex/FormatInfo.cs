/*
 * Applies Excel number formats, and for STACH data also alignment, to a worksheet range through
 * the IExcelNumberFormatter interface. FormatInfo steps through a flat list of format strings, one
 * per row or one per column, starting from an offset into that list. StachFormatInfo walks the
 * range cell by cell against a 2-D grid of STACH formats: PrepTargetArea runs first, then each
 * cell gets its number format and alignments. StachHeaderFormatInfo overrides only the grid
 * source, its size and the preparation step, and reuses that same loop for header cells.
 */
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Atlas;
using BelreVo.Protobuf.Stach.V2.Table;
using BelreVo.LEO.CoiHook.Stach;
using Point = System.Drawing.Point;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class FormatInfo : IExcelNumberFormatter
    {
        /// <summary>
        /// One entry per row or column, read from the start offset onward.
        /// </summary>
        public string[] NumberFormats { get; }
        public ApplyDirection DirectionOfFormat { get; }

        public FormatInfo(string[] numberFormats, ApplyDirection directionOfFormat)
        {
            NumberFormats = numberFormats;
            DirectionOfFormat = directionOfFormat;
        }

        /// <summary>
        /// Example: Columns direction, startOffset.X = 2, five formats and a four-column range.
        /// Columns 1, 2 and 3 get formats 2, 3 and 4. The loop then stops because loopIndex reaches
        /// 5, so column 4 keeps its format.
        /// </summary>
        public void ApplyFormatsToRange(Range range, Point startOffset)
        {
            var isColumns = DirectionOfFormat == ApplyDirection.Columns;
            var loopIndex = isColumns ? startOffset.X : startOffset.Y;
            var loopCount = isColumns ? range.Columns.Count : range.Rows.Count;

            // Ends at whichever comes first: the end of the range or the end of the format list.
            for (var i = 1; i <= loopCount && loopIndex < NumberFormats.Length; i++, loopIndex++)
            {
                // Excel's Rows and Columns collections are 1-based, so i starts at 1 while
                // loopIndex is a 0-based array index.
                var formatRange = (Range)(isColumns ? range.Columns[i] : range.Rows[i]);
                ApplyNumberFormat(formatRange, NumberFormats[loopIndex]);
            }
        }

        private void ApplyNumberFormat(Range range, string format)
        {
            range.NumberFormat = format;
        }

        public enum ApplyDirection
        {
            Rows, Columns
        }
    }

    public class StachHeaderFormatInfo : StachFormatInfo
    {

        /// <summary>
        /// Takes the same STACH data as the body formatter but reads its header grid instead.
        /// </summary>
        public StachHeaderFormatInfo(StachData columnOrganizedStach) : base(columnOrganizedStach)
        {
        }

        protected override DataFormat GetDataFormat(int row, int col)
        {
            return _stachData.HeaderFormats[row, col];
        }

        /// <summary>
        /// The loop bounds come from the dimensions of the Headers array, so they always match the
        /// HeaderFormats grid indexed by GetDataFormat.
        /// </summary>
        protected override int RowCount => _stachData.Headers.GetLength(0);
        protected override int ColCount => _stachData.Headers.GetLength(1);

        protected override void PrepTargetArea(Range rangeToBeFormatted)
        {
            // default implementation applies format to Body area only
            // no-op for headers, because they're typically styles set by the user
        }
    }

    public class StachFormatInfo : IExcelNumberFormatter
    {
        protected StachData _stachData;

        public StachFormatInfo(StachData columnOrganizedStach)
        {
            _stachData = columnOrganizedStach;
        }

        public void ApplyFormatsToRange(Range range, Point startOffset)
        {
            // Range cell (1,1) is always matched to data cell (0,0), so this formatter has no way
            // to start partway into the grid.
            if (startOffset.X != 0 || startOffset.Y != 0) throw new InvalidOperationException("For StachFormatInfo, start offsets must be 0.");

            // Runs before any cell is formatted. In this class it clears the whole range, so any
            // format the loop skips ends up cleared rather than left as it was.
            PrepTargetArea(range);

            // The loops cover only the overlap of range and data. Extra cells on either side are
            // not touched by the loop.
            int loopRows = Math.Min(range.Rows.Count, RowCount);
            int loopCols = Math.Min(range.Columns.Count, ColCount);
            for (int rowIndex = 0; rowIndex < loopRows; rowIndex++)
            {
                for (int colIndex = 0; colIndex < loopCols; colIndex++)
                {
                    var format = GetDataFormat(rowIndex, colIndex);
                    if (format != null)
                    {
                        string picture = StachToExcelNumberFormat(format.Format);
                        object hAlign = StachToExcelAlignment(format.Halign.ToString());
                        object vAlign = StachToExcelAlignment(format.Valign.ToString());
                        if (!string.IsNullOrEmpty(picture) || hAlign != null || vAlign != null)   // Small optimization to not try to apply the format if we didn't find any good strings to apply.
                        {
                            // Cells is 1-based, while the STACH grid is 0-based.
                            var currentRange = (Range)range.Cells[rowIndex + 1, colIndex + 1];

                            if (!string.IsNullOrEmpty(picture))
                            {
                                ApplyNumberFormat(currentRange, picture);
                            }
                            if (hAlign != null)
                            {
                                currentRange.HorizontalAlignment = hAlign;
                            }
                            if (vAlign != null)
                            {
                                currentRange.VerticalAlignment = vAlign;
                            }
                        }
                    }
                }
            }
        }

        protected virtual DataFormat GetDataFormat(int row, int col)
        {
            return _stachData.GetFormat(row, col);
        }

        protected virtual int RowCount => _stachData.RowCount;
        protected virtual int ColCount => _stachData.ColCount;

        protected virtual void PrepTargetArea(Range rangeToBeFormatted)
        {
            // ok to blow out whole range because new style is being applied to whole range
            rangeToBeFormatted.ClearFormats();
        }

        /// <summary>
        /// The values are stored as object so the same lookup result can be assigned to either
        /// HorizontalAlignment or VerticalAlignment. Keys are the enum names as ToString returns
        /// them.
        /// </summary>
        private static Dictionary<string, object> _alignments = new Dictionary<string, object>
        {
            { HorizontalAlignment.Left.ToString(), XlHAlign.xlHAlignLeft },
            { HorizontalAlignment.Center.ToString(), XlHAlign.xlHAlignCenter },
            { HorizontalAlignment.Right.ToString(), XlHAlign.xlHAlignRight },
            { VerticalAlignment.Top.ToString(), XlVAlign.xlVAlignTop },
            { VerticalAlignment.Middle.ToString(), XlVAlign.xlVAlignCenter },
            { VerticalAlignment.Bottom.ToString(), XlVAlign.xlVAlignBottom },
        };

        /// <summary>
        /// A null result tells the caller to leave that alignment as it is.
        /// </summary>
        private object StachToExcelAlignment(string alignment)
        {
            if (_alignments.TryGetValue(alignment, out object value))    // Could be "NONE"
            {
                return value;
            }

            return null;
        }

        /// <summary>
        /// A configured pattern takes precedence over the built-in one. The caller uses capture
        /// group 1 as the Excel format.
        /// </summary>
        private static readonly string _regexString = Settings.StachFormatRegex ?? "{0:([0 .,$%#_;dMy/\\-\\(\\)]*)}";
        private static readonly Regex _translatableStachPattern = new Regex(_regexString);
        /// <summary>
        /// Example with the default pattern: "{0:#,##0.00}" yields "#,##0.00". Text with no match,
        /// or with characters outside the allowed set, yields null, and the caller then skips the
        /// number format for that cell.
        /// </summary>
        internal static string StachToExcelNumberFormat(string numberFormat)
        {
            var exelMatch = _translatableStachPattern.Match(numberFormat);
            if (exelMatch.Success && exelMatch.Groups.Count > 0)
            {
                return exelMatch.Groups[1].Value;
            }

            return null; // manual preview only.
        }

        /// <summary>
        /// Blank formats are skipped. A format Excel rejects is logged rather than thrown, so the
        /// remaining cells in the loop still get formatted.
        /// </summary>
        private static void ApplyNumberFormat(Range range, string format)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(format))
                    return;
                
                range.NumberFormat = format;
            }
            catch (System.Exception e)
            {
                //CYDADEX doesn't emit this aleady... surprisingly this doesn't usually happen, but is still worth logging for future debug
                Log.Error($"Failed to apply STACH NumberFormat: ${format}", e);
            }
        }
    }
}
