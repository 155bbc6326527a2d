/*
 * Wraps each item enumerated from an Excel Range as a range format and lists them, indexed from
 * one as in Excel.
 */
using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelCellsFormatDirect : List<IExcelRangeFormat>, IExcelCellsFormat
    {
        public ExcelCellsFormatDirect(Range cells)
        {
            foreach (Range row in cells) {
                Add(new ExcelRangeFormatDirect(row, false));
            }
        }

        /// <summary>
        /// Index 1 maps to element 0, and index 0 throws.
        /// </summary>
        public new IExcelRangeFormat this[int index] => base[index - 1];
    }
}
