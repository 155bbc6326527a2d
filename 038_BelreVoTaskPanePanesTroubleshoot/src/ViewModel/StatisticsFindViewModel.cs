/*
 * Searches every worksheet of the active Excel workbook for formulas matching a given code, such
 * as FDS or FDSLIVE, through ExcelApplication.FindFormulasInRange, and returns the matches per
 * sheet together with a total count. It also offers helpers that intersect and union Excel ranges
 * through the running application. These return null or false when no application is available.
 */
using System;
using System.Linq;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class StatisticsFindViewModel
    {
        public const string CacheWarningRange = @"B1";
		public	Excel.Range[] FindFdsFormulas()
		{
		    int totalCodesFound;
			return FindAllInActiveWb("FDS", out totalCodesFound);
		}

		public Excel.Range[] FindFdsLiveFormulas()
		{
            int totalCodesFound;
            return FindAllInActiveWb("FDSLIVE", out totalCodesFound);
		}

        /// <param name="totalCodesFound">Total codes found in all sheets</param>
        public Excel.Range[] FindAllInActiveWb(string what, out int totalCodesFound)
        {
            // Set before the early return, so callers get 0 when there is no active workbook; in
            // that case the method returns null rather than an empty array.
            totalCodesFound = 0;
            if (Globals.ExcelApplication.ActiveWorkbook == null ||
                Globals.ExcelApplication.ActiveWorkbook.Sheets == null)
                return null;

            Sheets compSheet = Globals.ExcelApplication.ActiveWorkbook.Sheets;

            // ReSharper disable RedundantNameQualifier
            var excelApp = new ExcelApplication(Globals.ExcelApplication.GetApp());
            // ReSharper restore RedundantNameQualifier

            var foundFormulas = new Excel.Range[compSheet.Count];
            // Chart sheets fail the _Worksheet cast and become null, and the __FDSCACHE__ sheet is
            // skipped, so both keep a null slot in the result.
            foreach (var ws in compSheet.Cast<object>().Select(item => item as _Worksheet).Where(ws => ws != null && !ws.Name.Equals("__FDSCACHE__")))
            {
                var result = excelApp.FindFormulasInRange(new ExcelApplication.FormulaFindParams(what), ws.UsedRange);
                // Sheet Index is 1-based, so each result lands at its sheet's position; e.g. with
                // three sheets where the second is the cache sheet, the array is [hits, null,
                // hits].
                foundFormulas[ws.Index - 1] = result.CodesFound;
                totalCodesFound += result.CodeCount;
            }
            return foundFormulas;
        }

        private static bool RangesIntersect(Excel.Range range1, Excel.Range range2)
        {
            Excel._Application excel = Globals.ExcelApplication.GetApp();
            if (excel == null) return false;

            if (range1 == null || range2 == null)
                return false;
            // Intersect is only reached when both ranges have the same parent object.
            return range1.Parent == range2.Parent && excel.Intersect(range1, range2) != null;

        }

        // This function must receive exactly 30 ranges because excel *hates* Union when it receives special ranges such as: the entire row and the entire column
        // Using explicitly named parameters would be much messier
        public static Excel.Range UnionMaxRangeArray(Excel.Range[] ranges)
        {
            Excel._Application excel = Globals.ExcelApplication.GetApp();
            if (excel == null) return null;

            // Any array whose length is not exactly 30 yields null.
            if (ranges.Length == 30)
                return excel.Union(ranges[0], ranges[1], ranges[2], ranges[3], ranges[4], ranges[5], ranges[6],
                    ranges[7], ranges[8], ranges[9], ranges[10], ranges[11], ranges[12], ranges[13], ranges[14],
                    ranges[15], ranges[16], ranges[17], ranges[18], ranges[19], ranges[20], ranges[21], ranges[22],
                    ranges[23], ranges[24], ranges[25], ranges[26], ranges[27], ranges[28], ranges[29]);
            return null;
        }

        public static Excel.Range UnionRanges(Excel.Range range1, Excel.Range range2)
        {
            Excel._Application excel = Globals.ExcelApplication.GetApp();
            if (excel == null) return null;

            // If one side is null the other is returned as is, so two nulls give null, and folding
            // ranges into a null starting value works.
            if (range1 == null) return range2;
            if (range2 == null) return range1;
            // Excel's Union takes many optional range arguments, and the unused ones are passed as
            // Type.Missing.
            return excel.Union(range1, range2, System.Type.Missing, System.Type.Missing, System.Type.Missing,
                System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing,
                System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing,
                System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing,
                System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing,
                System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing);
        }
    }
}
