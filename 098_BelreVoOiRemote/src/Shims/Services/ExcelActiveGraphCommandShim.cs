/*
 * Runs an ActiveGraph command against a chart in Excel. ProcessCommand first requires an active
 * workbook and that Excel is not in cell edit mode. It then picks the chart: through the chart
 * handler when the options name any target, otherwise from the OLE object selected in Excel. The
 * chart object is handed to ActiveGraphCommandExecutor, and its string result is returned.
 */
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Shims.Models;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using SpreadsheetSheetRef = BelreVo.Utilities.Office.OiRemote.Excel.Models.SheetRef;
using Microsoft.Office.Interop.Excel;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using System;

namespace BelreVo.OiRemote.Shims.Services
{
    public partial class ExcelActiveGraphCommandShim : IActiveGraphCommandShim
    {
        private readonly IExcelApplicationWrapper _excelApp;

        private readonly Application _excelInteropApp;
        private readonly ISpreadsheetChartHandler _spreadsheetChartHandler;

        public ExcelActiveGraphCommandShim(IExcelApplicationWrapper excelApp, Application excelInteropApp, ISpreadsheetChartHandler spreadsheetChartHandler)
        {
            _excelApp = excelApp ?? throw new ArgumentNullException(nameof(excelApp));
            _excelInteropApp = excelInteropApp ?? throw new ArgumentNullException(nameof(excelInteropApp));
            _spreadsheetChartHandler = spreadsheetChartHandler ?? throw new ArgumentNullException(nameof(spreadsheetChartHandler));
        }

        public string ProcessCommand(ActiveGraphCommandOptions options)
        {
            if (_excelApp.ActiveWorkbook == null)
            {
                throw new ExcelNoActiveWorkbookException(
                    "Could not process ActiveGraph command because there is no active workbook.");
            }
            if (_excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException(
                    "Excel application must not be in edit mode to process an ActiveGraph command.");
            }

            // Example: options with only SheetRef.Name set to a blank string count as no target,
            // so the current selection is used.
            object chart = HasTarget(options) ? ResolveFromTarget(options) : GetSelectedFdsChart();
            return ActiveGraphCommandExecutor.ExecuteCommand(chart, options);
        }

        /// <summary>
        /// True when a workbook name or chart index is given, or when SheetRef has an index or a
        /// non-blank name or code name; blank strings count as unset.
        /// </summary>
        private static bool HasTarget(ActiveGraphCommandOptions options)
        {
            if (!string.IsNullOrWhiteSpace(options.WorkbookName)
                || options.ChartIndex != null)
            {
                return true;
            }

            SpreadsheetSheetRef? sheetRef = options.SheetRef;
            if (sheetRef != null && (sheetRef.Index != null
                || !string.IsNullOrWhiteSpace(sheetRef.Name)
                || !string.IsNullOrWhiteSpace(sheetRef.CodeName)))
            {
                return true;
            }

            return false;
        }

        private object ResolveFromTarget(ActiveGraphCommandOptions options)
        {
            try
            {
                return _spreadsheetChartHandler.ResolveTargetFdsChart(options);
            }
            catch (Exception ex)
            {
                // Any failure of the handler becomes an invalid-argument error; only its message
                // is carried into the new text, not the exception itself.
                throw new InvalidArgumentPrimitiveException(
                    $"Could not resolve target ActiveGraph: {ex.Message}");
            }
        }

        private object GetSelectedFdsChart()
        {
            if (!(_excelInteropApp.Selection is OLEObject oleObject))
            {
                throw new InvalidArgumentPrimitiveException(
                    "No OLE object is currently selected in Excel.");
            }

            // The null check comes first so StartsWith is never called on null; any object whose
            // ProgID begins with the chart control prefix is accepted.
            if (oleObject.progID == null || !oleObject.progID.StartsWith("FDSCHART.FDSChartCtrl"))
            {
                throw new InvalidArgumentPrimitiveException(
                    $"Selected OLE object is not an FDSChart (progID: {oleObject.progID}).");
            }

            // Returns the embedded control's own object, not the OLEObject container around it.
            return oleObject.Object;
        }
    }
}
