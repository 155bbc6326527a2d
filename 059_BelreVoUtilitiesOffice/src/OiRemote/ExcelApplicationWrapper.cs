/*
 * Adapts an ExcelApplication to the IExcelApplicationWrapper interface, through which the
 * temporary range and sheet selectors in this namespace reach Excel. Most members forward straight
 * to the wrapped instance. The two range methods add their own logic: one turns the current
 * selection into an absolute address with its sheet name, and the other joins several addresses
 * into one range on the active worksheet and selects it, after checking that a workbook and a
 * worksheet are active.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.Excel.Exceptions;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote
{
    using XL = Microsoft.Office.Interop.Excel;
    /// <summary>
    /// Inherits from <see cref="IExcelApplicationWrapper"/> to wrap a <see cref="ExcelApplication"/> object.
    /// </summary>
    public class ExcelApplicationWrapper : IExcelApplicationWrapper
    {
        private readonly ExcelApplication _excelApp;

        /// <summary>
        /// Creates a wrapper around a <see cref="ExcelApplication"/> instance.
        /// </summary>
        /// <param name="excelApp"></param>
        public ExcelApplicationWrapper(ExcelApplication excelApp)
        {
            _excelApp = excelApp;
        }

        /// <inheritdoc />
        public bool IsInEditMode
        {
            get
            {
                // Only this member checks for a missing application, and it raises
                // InvalidOperationException rather than letting a null reference surface.
                return (_excelApp ?? throw new InvalidOperationException("ExcelApplication has not been initialized.")).IsInEditMode;
            }
        }

        /// <inheritdoc />
        public dynamic Selection 
        { 
            get { return _excelApp.Selection; }
            set { _excelApp.Selection = value; }
        }

        /// <inheritdoc />
        public Workbook ActiveWorkbook { get { return _excelApp.ActiveWorkbook; } }

        /// <inheritdoc />
        public Sheets SelectedSheetsInActiveWindow { get { return _excelApp.SelectedSheetsInActiveWindow; } }

        /// <inheritdoc />
        public Workbook SafelyAddWorkbook(Workbook activeWorkbook, string sourceFileName)
        {
            return _excelApp.SafelyAddWorkbook(activeWorkbook, sourceFileName);
        }

        /// <inheritdoc />
        public void SelectSheetsByName(IEnumerable<string> names)
        {
            _excelApp.SelectSheetsByName(names);
        }
        
        /// <inheritdoc />
        public RangeReferenceAddress GetSelectedAddressRange()
        {
            // Anything that is not a Range yields no address, and that case returns null instead
            // of throwing.
            var selection = _excelApp.Selection;
            if (selection == null)
            {
                return null;
            } 

            var selectedRange = selection as XL.Range;
            if (selectedRange == null) 
            {
                return null;
            }

            XL.Worksheet sheet = selectedRange.Worksheet;
                
            // Address[true, true] asks for absolute rows and columns, so B2:C3 comes back as
            // $B$2:$C$3, which is why ReferenceType is fixed to absolute.
            return new RangeReferenceAddress 
            {
                Address = selectedRange.Address[true, true],
                ReferenceType = "absolute",
                WorksheetName = sheet?.Name
            };
        }

        public void SelectRangeAddresses(IEnumerable<string> addresses)
        {
            if (addresses == null)
            {
                throw new ArgumentNullException(nameof(addresses));
            }

            // The list is built once so that the count check and the join walk the same items.
            var addressList = addresses.ToList();
            if (addressList.Count == 0)
            {
                throw new ArgumentException("At least one address must be provided.", nameof(addresses));
            }

            // The checks run from broadest to narrowest: first no workbook, then an active sheet
            // that is not a worksheet (for example a chart sheet), each with its own exception
            // type.
            if (_excelApp.ActiveWorkbook == null)
            {
                throw new ExcelNoActiveWorkbookException("No active workbook available.");
            }

            var activeSheet = _excelApp.ActiveSheet as XL.Worksheet;
            if (activeSheet == null)
            {
                throw new ExcelSheetInvalidException("Active sheet is not a worksheet.");
            }

            // Excel accepts a comma-separated union, so ["A1", "C3:D4"] becomes "A1,C3:D4" and is
            // resolved in a single Range call on the active sheet.
            var combinedAddress = string.Join(",", addressList);
            XL.Range rangeToSelect;

            try
            {
                rangeToSelect = activeSheet.Range[combinedAddress];
            }
            catch (Exception ex)
            {
                // Any failure to resolve the address is rewrapped as ExcelRangeInvalidException,
                // with the original kept as the inner exception and its message in the text.
                throw new ExcelRangeInvalidException(
                    $"Could not resolve range address '{combinedAddress}': {ex.Message}",
                    ex);
            }

            _excelApp.SelectRange(rangeToSelect);
        }
    }
}
