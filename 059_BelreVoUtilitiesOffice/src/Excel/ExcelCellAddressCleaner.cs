/*
 * Strips the active workbook and sheet prefix from an Excel address, so "'[Book]Sheet'!A1" or
 * "[Book]Sheet!A1" becomes "A1", then drops any leftover "[Book]".
 */
using System;

namespace BelreVo.Utilities.Office.Excel
{
    public static class ExcelCellAddressCleaner
    {
        public static string CleanAddress(string address, string activeWorkbookName, string activeWorksheetName)
        {
            var startSelect = address.StartsWith("'") ? "'" : "";
            address = address.Replace(startSelect + "[" + activeWorkbookName + "]" + activeWorksheetName + startSelect + '!', "")
                .Replace("[" + activeWorkbookName + "]", "");
            return address;
        }
    }
}
