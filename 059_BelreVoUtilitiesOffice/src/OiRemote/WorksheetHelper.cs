using System;
using System.Linq;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Finds the worksheet that a <see cref="SheetRef"/> names, and ranges on it.
    /// </summary>
    public static class WorksheetHelper
    {
        /// <summary>
        /// The worksheet of the named workbook (the active one when null) that the reference names,
        /// or that workbook's active sheet when there is no reference.
        /// </summary>
        public static Worksheet ResolveTargetSheet(Application excelApp, string workbookName, SheetRef sheetRef)
        {
            Workbook workbook = WorkbookHelper.GetTargetWorkbook(excelApp, workbookName);
            return sheetRef == null ? ResolveActiveSheet(workbook) : ResolveWorksheet(workbook, sheetRef);
        }

        /// <summary>
        /// The active sheet of the workbook, which must be a worksheet.
        /// </summary>
        public static Worksheet ResolveActiveSheet(Workbook workbook)
        {
            return workbook.ActiveSheet as Worksheet ?? throw new ExcelSheetInvalidException("The active sheet is not a worksheet.");
        }

        /// <summary>
        /// The worksheet that the reference names: by its zero-based index, else its name, else its
        /// code name.
        /// </summary>
        public static Worksheet ResolveWorksheet(Workbook workbook, SheetRef sheetRef)
        {
            var worksheets = workbook.Worksheets.Cast<Worksheet>().ToList();
            Worksheet found;
            if (sheetRef.Index != null)
            {
                found = worksheets.FirstOrDefault(w => w.Index - 1 == sheetRef.Index.Value);
            }
            else if (!string.IsNullOrWhiteSpace(sheetRef.Name))
            {
                found = worksheets.FirstOrDefault(w => string.Equals(w.Name, sheetRef.Name, StringComparison.OrdinalIgnoreCase));
            }
            else if (!string.IsNullOrWhiteSpace(sheetRef.CodeName))
            {
                found = worksheets.FirstOrDefault(w => string.Equals(w.CodeName, sheetRef.CodeName, StringComparison.OrdinalIgnoreCase));
            }
            else
            {
                return ResolveActiveSheet(workbook);
            }

            return found ?? throw new ExcelSheetNotFoundException($"Sheet {sheetRef.Name ?? sheetRef.CodeName ?? sheetRef.Index?.ToString()} does not exist");
        }

        /// <summary>
        /// The range of the worksheet at the address.
        /// </summary>
        public static Range ResolveRange(Worksheet worksheet, string address)
        {
            if (string.IsNullOrWhiteSpace(address))
            {
                throw new ExcelRangeInvalidException("Address not provided");
            }

            try
            {
                return worksheet.Range[address];
            }
            catch (Exception ex)
            {
                throw new ExcelRangeInvalidException($"Invalid range: {address}", ex);
            }
        }
    }
}
