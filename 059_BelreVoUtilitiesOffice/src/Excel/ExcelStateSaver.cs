/*
 * Takes a snapshot of Excel application state when constructed, and later writes it back, around
 * an action that changes that state. The constructor reads calculation mode, active workbook,
 * active sheet, interaction and alert flags, selection, selected sheets, interrupt key and screen
 * updating. RestoreSavedState applies these values in a fixed order.
 */
using MSExcel = Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.Excel;
namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelStateSaver
    {
        private readonly MSExcel._Workbook _savedActiveWorkbook;
        public Sheets SavedSelectedSheets { get; private set; }
        private readonly object _savedActiveSheet;
        private readonly object _savedSelection;
        public bool SavedScreenUpdating { get; private set; }
        public Microsoft.Office.Interop.Excel.XlCalculation SavedCalcMode { get; private set; }
        private readonly bool _savedInteractiveMode;
        private readonly bool _savedAlertMode;
        private readonly MSExcel.XlCalculationInterruptKey _savedCalculationInterruptKey;

        /// <summary>
        /// Save all relevant excel App Settings for later restoration after running an action
        /// </summary>
        public ExcelStateSaver(ExcelApplication xlApp)
        {
            SavedCalcMode = xlApp.Calculation;
            _savedActiveWorkbook = xlApp.ActiveWorkbook;
            _savedActiveSheet = xlApp.ActiveSheet;
            _savedInteractiveMode = xlApp.Interactive;
            _savedAlertMode = xlApp.DisplayAlerts;
            _savedSelection = xlApp.Selection;
            SavedSelectedSheets = xlApp.SelectedSheetsInActiveWindow;
            _savedCalculationInterruptKey = xlApp.CalculationInterruptKey;
            SavedScreenUpdating = xlApp.ScreenUpdating;
        }

        /// <summary>
        ///  Restore all the previously saved Excel App Settings 
        /// </summary>
        public void RestoreSavedState(ExcelApplication xlApp)
        {
            xlApp.Calculation = SavedCalcMode;
            xlApp.Interactive = _savedInteractiveMode;
            _savedActiveWorkbook.Activate();
            ExcelApplication.SelectSheets(SavedSelectedSheets);
            ExcelApplication.ActivateSheet(_savedActiveSheet);
            xlApp.Selection = _savedSelection;
            xlApp.DisplayAlerts = _savedAlertMode;
            xlApp.CalculationInterruptKey = _savedCalculationInterruptKey;
            xlApp.ScreenUpdating = SavedScreenUpdating;
        }
    }
}
