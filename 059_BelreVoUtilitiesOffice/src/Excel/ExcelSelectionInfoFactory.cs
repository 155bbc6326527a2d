/*
 * Turns Excel's current selection into one OfficeSelectionInfoBase subclass. All three public
 * entry points pass flags to CreateExcelSelectionInfo. That method tests for no selection, then a
 * Range, then an OLE object, then an active chart, and falls back to OfficeSelectionInfoOther.
 */
using System;
using BelreVo.Utilities.Office.Excel;
using MSExcel = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelSelectionInfoFactory
    {
        public static OfficeSelectionInfoBase NewExcelSelectionInfo(ExcelApplication excelApplication)
        {
            return CreateExcelSelectionInfo(excelApplication, false);
        }

        public static OfficeSelectionInfoBase NewExcelSelectionInfoRange(ExcelApplication excelApplication)
        {
            return CreateExcelSelectionInfo(excelApplication, true);
        }

        /// <summary>
        /// With onlyCheckCells set, anything that is not a Range becomes OfficeSelectionInfoOther,
        /// even an OLE object or a chart.
        /// </summary>
        public static OfficeSelectionInfoBase NewExcelSelectionInfoCellsOnly(ExcelApplication excelApplication, bool useRange)
        {
            return CreateExcelSelectionInfo(excelApplication, useRange, true);
        }

        private static OfficeSelectionInfoBase CreateExcelSelectionInfo(ExcelApplication excelApplication, bool useRange, bool onlyCheckCells = false)
        {
            object selection = null;
            if (excelApplication != null)
            {
                selection = excelApplication.Selection;
            }

            // A null application and an empty selection both give the no-selection result.
            if (selection == null) return new OfficeSelectionInfoNoSelection();

            if (selection is MSExcel.Range)
            {
                // When useRange is false, the Range is dropped and ExcelSelectionInfoCell reads
                // the active cell from the application instead.
                return useRange ? (OfficeSelectionInfoBase) new ExcelSelectionInfoRange(excelApplication, selection as MSExcel.Range) : new ExcelSelectionInfoCell(excelApplication);
            }

            if (!onlyCheckCells)
            {
                if (selection is MSExcel.OLEObject)
                {
                    return new ExcelSelectionInfoOleObject(selection as MSExcel.OLEObject);
                }

                // A chart is found through ActiveChart, not by the type of the selection, so it is
                // checked only after the OLE test fails.
                if (TryParseChart(excelApplication, out MSExcel.Chart activeChart))
                {
                    return new ExcelSelectionInfoChart(activeChart);
                }
            }

            return new OfficeSelectionInfoOther(selection);
        }

        /// <summary>
        /// Any exception from ActiveChart counts as no chart: activeChart is set to null and the
        /// method returns false.
        /// </summary>
        private static bool TryParseChart(ExcelApplication excelApplication, out MSExcel.Chart activeChart)
        {
            try
            {
                activeChart = excelApplication.ActiveChart;
            }
            catch (Exception) // Error checking here is just to return false since this logic is testing if activechart is available.
            {
                activeChart = null;
            }
            return activeChart != null;
        }
    }
}
