/*
 * Pairs an IExcelNumberFormatter with a flag that turns off text wrapping, and passes format
 * requests straight through to the formatter.
 */
using System;
using System.Drawing;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class OutputRangeFormat
    {
        private bool _shouldClearTextWrap { get; }
        public IExcelNumberFormatter Formats { get; }

        public OutputRangeFormat(bool shouldClearTextWrap, IExcelNumberFormatter formatter)
        {
            _shouldClearTextWrap = shouldClearTextWrap;

            Formats = formatter;
        }

        /// <summary>
        /// Apply formats to selected range
        /// </summary>
        /// <param name="range"></param>
        public void ApplyFormatsToRange(Excel.Range range, Point startOffset)
        {
            // The offset is passed on unchanged, so a StachFormatInfo formatter throws here unless
            // it is (0,0).
            Formats.ApplyFormatsToRange(range, startOffset);
        }

        /// <summary>
        /// When the flag is false, the range's existing wrap setting is left untouched.
        /// </summary>
        public void ApplyWrapTextFormat(Excel.Range range)
        {
            if (_shouldClearTextWrap)
            {
                range.WrapText = false;
            }
        }

        private void ApplyNumberFormat(Excel.Range range, string format)
        {
            range.NumberFormat = format;
        }
    }
}
