using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Finds the workbook and the sheets that a primitive names; a null name means the active one.
    /// </summary>
    public static class WorkbookHelper
    {
        /// <summary>
        /// The named open workbook, or the active workbook when no name is given.
        /// </summary>
        public static Workbook GetTargetWorkbook(Application excelApp, string workbookName)
        {
            if (string.IsNullOrEmpty(workbookName))
            {
                return excelApp.ActiveWorkbook ?? throw new ExcelNoActiveWorkbookException("No active workbook found.");
            }

            try
            {
                return excelApp.Workbooks[workbookName];
            }
            catch (Exception ex)
            {
                throw new ExcelWorkbookNotFoundException($"Workbook {workbookName} is not open or does not exist", ex);
            }
        }

        /// <summary>
        /// The named sheet of the workbook (a worksheet or a chart sheet), or its active sheet.
        /// </summary>
        public static dynamic GetTargetSheet(Workbook workbook, string sheetName)
        {
            if (string.IsNullOrEmpty(sheetName))
            {
                return workbook.ActiveSheet ?? throw new ExcelSheetNotFoundException("The workbook has no active sheet.");
            }

            return workbook.Sheets.GetByNameOrDefault(sheetName) ?? throw new ExcelSheetNotFoundException($"Sheet {sheetName} does not exist");
        }

        /// <summary>
        /// The named worksheet of the workbook, or its active sheet; a chart sheet is refused.
        /// </summary>
        public static Worksheet GetTargetWorksheet(Workbook workbook, string worksheetName)
        {
            object sheet = GetTargetSheet(workbook, worksheetName);
            return sheet as Worksheet ?? throw new ExcelSheetInvalidException($"Sheet {worksheetName ?? "(active)"} is not a worksheet");
        }

        /// <summary>
        /// The named sheets in the order given, or every sheet of the workbook when none are named.
        /// </summary>
        public static List<object> GetTargetSheets(Workbook workbook, IEnumerable<string> sheetNames)
        {
            if (sheetNames == null || !sheetNames.Any())
            {
                return workbook.Sheets.Cast<object>().ToList();
            }

            return sheetNames.Select(name => (object)GetTargetSheet(workbook, name)).ToList();
        }

        /// <summary>
        /// An identifier of the open workbook, valid while Excel keeps it open: a hash of its COM
        /// pointer, as OpenPresentationIdHelper gives for presentations.
        /// </summary>
        public static string GetOpenExcelId(_Workbook workbook)
        {
            if (workbook == null)
            {
                throw new ArgumentNullException(nameof(workbook));
            }

            IntPtr pointer = Marshal.GetIUnknownForObject(workbook);
            Marshal.Release(pointer);
            using (SHA256 sha256 = SHA256.Create())
            {
                return BitConverter.ToString(sha256.ComputeHash(BitConverter.GetBytes(pointer.ToInt64())), 0, 8).Replace("-", "").ToLower();
            }
        }
    }
}
