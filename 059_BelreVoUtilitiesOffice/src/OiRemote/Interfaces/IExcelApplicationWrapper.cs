using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    /// <summary>
    /// Simple interface to wrap a <see cref="BelreVo.Utilities.Office.Excel.ExcelApplication"/>.
    /// </summary>
    public interface IExcelApplicationWrapper
    {
        /// <summary>
        /// Gets a value that determines if the application is in Edit mode. Edit mode occurs when a cell is being edited.
        /// </summary>
        bool IsInEditMode { get; }

        /// <summary>
        /// Get or set a value indicating the current selected object.
        /// </summary>
        dynamic Selection { get; set; }

        /// <summary>
        /// Gets the active workbook. Returns <c>null</c> if there is no active worksheet.
        /// </summary>
        Workbook ActiveWorkbook { get; }

        /// <summary>
        /// Gets an instance of the Excel application's <c>Sheets</c> collection representing the grouped, selected sheets in a sheet tab.
        /// </summary>
        Sheets SelectedSheetsInActiveWindow { get; }

        /// <summary>
        /// Adds a new worksheet to the specified <paramref name="activeWorkbook"/> via <c>Workbooks.Add()</c>, activates the added worksheet (<c>add.Activate()</c>) then returns the newly added
        /// workbook. If the activation of the newly added workbook fails, the original workbook added is returned, regardless of it being active or not.  This method is potentially going to be in a Thread Pool thread which does not allow OLE32 calls, however it is necessary to activate the added
        /// workbook so it saves it properly. This method will first set the <c>ThreadState</c> of the currently executing thread to the OLE32-supporting single apartment model. This ensures that any calls made to OLE32 will be successful. If this method is not run in a Thread Pool thread, the thread state is left alone so that it isn't overwritten.
        /// </summary>
        /// <param name="activeWorkbook"></param>
        /// <param name="sourceFileName"></param>
        /// <returns>The workbook</returns>
        Workbook SafelyAddWorkbook(Workbook activeWorkbook, string sourceFileName);

        /// <summary>
        /// Selects all of the given sheets. If no sheets are provided, all sheets are selected. Selecting multiple sheets causes Excel to group the sheets together so that when you edit any sheet in the group, all sheets are edited, regardless if this call is being made on a different thread than Excel main thread.
        /// </summary>
        void SelectSheetsByName(IEnumerable<string> names);

        /// <summary>
        /// Gets the active selection in Excel as a <see cref="RangeReferenceAddress"/>. If the selection is <c>null</c> then <c>null</c> is returned. The full range address is retrieved using the Application Selection's <c>get_Address(true, true, ref rowAbsolute, ref columnAbsolute, ref referenceStyle, Type.Missing, Type.Missing)</c>. The worksheet name associated with the range is also obtained using the Application Selection's <c>Worksheet.Name</c>.
        /// </summary>
        /// <returns></returns>
        RangeReferenceAddress GetSelectedAddressRange();

        /// <summary>
        /// Selects one or more discrete ranges by their A1, Named, or R1C1 addresses. Addresses may be mixed style.
        /// </summary>
        /// <param name="addresses">
        /// An <see cref="System.Collections.Generic.IEnumerable{T}"/> of Excel range addresses. Multiple addresses are combined into
        /// a single comma-joined range, e.g. <c>["A1", "B2", "C3:D4"]</c> selects <c>A1,B2,C3:D4</c>.
        /// </param>
        /// <exception cref="ArgumentNullException">Must provide
        /// addresses.</exception>
        /// <exception cref="ArgumentException">Must not be empty.</exception>.
        /// <exception cref="BelreVo.Utilities.Office.Excel.Exceptions.ExcelNoActiveWorkbookException">Must have an active workbook.</exception>
        /// <exception cref="BelreVo.Utilities.Office.Excel.Exceptions.ExcelSheetInvalidException">Must have an active worksheet.</exception>
        /// <exception cref="BelreVo.Utilities.Office.Excel.Exceptions.ExcelRangeInvalidException">Range address was invalid.</exception>
        void SelectRangeAddresses(IEnumerable<string> addresses);
    }
}
