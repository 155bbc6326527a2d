/*
 * Switches Excel to manual calculation for the lifetime of the object and, on Dispose, restores
 * the mode that was read at construction, writing Calculation only when it differs.
 */
using Microsoft.Office.Interop.Excel;
using System;

namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelManualCalculationMode : IDisposable
    {
        private readonly ExcelApplication _excelApplication;
        private readonly XlCalculation _previousCalculationMode;

        public ExcelManualCalculationMode(ExcelApplication excelApplication)
        {
            _excelApplication = excelApplication;
            // The mode is captured before switching, so a nested instance records manual and
            // leaves restoring the original mode to the outer one.
            _previousCalculationMode = _excelApplication.Calculation;
            if (_excelApplication.Calculation != XlCalculation.xlCalculationManual)
            {
                _excelApplication.Calculation = XlCalculation.xlCalculationManual;
            }
        }

        public void Dispose()
        {
            if (_excelApplication.Calculation != _previousCalculationMode)
            { 
                _excelApplication.Calculation = _previousCalculationMode;
            }
        }
    }
}
