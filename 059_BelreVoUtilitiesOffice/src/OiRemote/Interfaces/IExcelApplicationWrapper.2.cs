using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    /// <summary>
    /// Interface for excel application wrapper
    /// </summary>
    public interface IExcelApplicationWrapper
    {
        /// <summary>
        /// While a cell is being edited the object model refuses most calls, so callers check this
        /// first.
        /// </summary>
        bool IsInEditMode { get; }

        object Selection { get; set; }

        /// <summary>
        /// Adds a workbook from a source file, with the active workbook passed in alongside it.
        /// </summary>
        Workbook SafelyAddWorkbook(Workbook activeWorkbook, string sourceFileName);

        Workbook ActiveWorkbook { get; }

        Sheets SelectedSheetsInActiveWindow { get; }

        void SelectSheetsByName(IEnumerable<string> names);

        /// <summary>
        /// Reads the current selection as range addresses; SelectRangeAddresses sets it the same
        /// way.
        /// </summary>
        RangeReferenceAddress GetSelectedAddressRange();

        void SelectRangeAddresses(IEnumerable<string> addresses);
    }
}
