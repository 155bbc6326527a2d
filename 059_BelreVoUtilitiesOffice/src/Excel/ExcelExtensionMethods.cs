using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Windows;

namespace BelreVo.Utilities.Office.Excel
{
    using Excel = Microsoft.Office.Interop.Excel;

    using Office = Microsoft.Office.Core;

    /// <summary>
    /// Utility methods involving <code>Microsoft.Office.Interop.Excel</code> objects and the <code>Range</code>
    /// object specifically. In general, extension method interfaces should mimic (as close as possible) the 
    /// signatures and behavior of the Excel methods they are encapsulating. Extension methods themselves should 
    /// not have logging. These types are deliberately "pure" to create Excel functionality without environmental
    /// duplication. The only time an Excel "Extension" method should have logging is when it's original behavior
    /// native to the library was to log the action.
    /// </summary>
    public static class ExcelExtensionMethods
    {
        #region -- Method and Property Access Helpers --

        /// <summary>
        /// An access operation that will not error out if the Range has no formula.
        /// </summary>
        /// <param name="range">The Range that gets accessed.</param>
        /// <returns>True - if the Range has a formula, false otherwise.</returns>
        [DebuggerStepThrough]
        public static bool SafeHasFormula(this Excel.Range range)
        {
            try
            {
                // HasFormula is a Variant that is true, false or null when only some cells hold
                // formulas. Comparing it against false means a mixed range counts as having a
                // formula, and only an all-false result gives false.
                return range != null && (bool)!range.HasFormula.Equals(false);
            }
            catch { return false; }
        }

        /// <summary>
        /// Implements <see cref="Microsoft.Office.Interop.Excel.Range.Formula"/>, but does not
        /// error out if the Range is not a Range or is null. This always returns <code>null</code>
        /// if the Range has no formula property to access.
        /// </summary>
        /// <param name="range">The Range to access property on.</param>
        /// <returns>
        /// The value of the Range's formula if available. Check to ensure that the Range actually has 
        /// a formula using <see cref="BelreVo.Utilities.Office.Excel.ExcelExtensionMethods.SafeHasFormula(Microsoft.Office.Interop.Excel.Range)"/>
        /// </returns>
        [DebuggerStepThrough]
        public static string SafeGetFormula(this Excel.Range range)
        {
            try
            {
                return range.Formula as string;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Implements <see cref="Excel.Range.Value"/>, but OBO a failure reflecting on a non-value property.
        /// This always returns <code>null</code> if the Range has nothing in it.
        /// </summary>
        /// <param name="range">The Range to call Value getter on.</param>
        /// <returns>
        /// The value associated with the Range, if it has one.
        /// </returns>
        [DebuggerStepThrough]
        public static string SafeGetValue(this Excel.Range range)
        {
            try
            {
                return range.Value as string;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Gets the range address in A1 notation without any external workbook, i.e. Sheet1!$A$1.
        /// </summary>
        /// <param name="rng"></param>
        /// <returns></returns>
        public static string SafeGetAddress(this Excel.Range rng)
        {
            return SafeGetAddress(rng, false);
        }

        /// <summary>
        /// Gets a range's address in A1 notation.
        /// </summary>
        /// <param name="rng"></param>
        /// <param name="includeWorkbook">True - if the original address should include the worksheet name.</param>
        /// <returns>The address in A1 notation if rng is not null or empty string.</returns>
        [DebuggerStepThrough]
        public static string SafeGetAddress(this Excel.Range rng, bool includeWorkbook)
        {
            if (rng == null)
                return String.Empty;
            // Type.Missing leaves External at Excel's default, which gives a sheet-local address.
            // Passing true adds the workbook and sheet prefix.
            object actualValue = includeWorkbook == true ? true : Type.Missing;
            try
            {
                // Both anchors are false, so the address is relative, for example A1 rather than
                // $A$1.
                return rng.get_Address(false, false, Excel.XlReferenceStyle.xlA1, actualValue, Type.Missing);
            }
            catch
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// Gets the range address in A1 notation without any external workbook, i.e. Sheet1!$A$1.
        /// This returns an absolute address.
        /// </summary>
        /// <param name="rng"></param>
        /// <returns></returns>
        public static string SafeGetFullAddress(this Excel.Range rng)
        {
            return SafeGetFullAddress(rng, false, false);
        }

        /// <summary>
        /// Gets a range's address in A1 notation.
        /// </summary>
        /// <param name="range"></param>
        /// <param name="rowAnchor"></param>
        /// <param name="columnAnchor"></param>
        /// <returns>The address in A1 notation if rng is not null or empty string.</returns>
        [DebuggerStepThrough]
        public static string SafeGetFullAddress(this Excel.Range range, bool rowAnchor, bool columnAnchor)
        {
            try
            {
                // External is always true here, so the result carries the workbook and sheet. The
                // anchor flags choose between $ and no $.
                return range == null ? "" : range.get_Address(rowAnchor, columnAnchor, Excel.XlReferenceStyle.xlA1, true, Type.Missing);
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Determine if the Range has array formula. 
        /// </summary>
        /// <param name="range">The Range instance that get the method is called on.</param>
        /// <returns>True - range has array formula.</returns>
        [DebuggerStepThrough]
        public static bool SafeHasArray(this Excel.Range range)
        {
            try
            {
                return range.HasArray == true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Gets the Range that forms which cell source data is taken from.
        /// </summary>
        /// <param name="range">The Excel Range instance that contains cell's that have precedent cell's.</param>
        /// <returns>Excel.Range. The range of cell's that are the source of data.</returns>
        [DebuggerStepThrough]
        public static Excel.Range SafeGetPrecedents(this Excel.Range range)
        {
            try
            {
                return range == null ? null : range.Precedents as Excel.Range;
            }
            catch
            {
                return null;
            }
        }
        #endregion

        #region -- Find and Replace --
        /// <summary>
        /// Finds the first instance of the criteria given the options in various lookIn, searchOrder, and matchCase.
        /// </summary>
        /// <param name="searchRange">The range to search within.</param>
        /// <param name="what">The string to search for.</param>
        /// <param name="lookIn">Indicates whether to look in formulas or values.</param>
        /// <param name="searchOrder">Denotes whether to search in a row-wise or column-wise fashion.</param>
        /// <param name="matchCase">Denotes whether to match the case of the search string when searching.</param>
        /// <returns>A range object indicating the location of the cell that contains the first found string occurrence.</returns>
        public static Excel.Range FindString(this Excel.Range searchRange, string what, Excel.XlFindLookIn lookIn, Excel.XlSearchOrder searchOrder, bool matchCase)
        {
            if (searchRange == null || what == null)
                return null;
            //NOTE: Do not use the system defaults as the Range.Find method does not persist settings, unlike the UI.
            return searchRange.Find(what, searchRange.GetLastCell(), lookIn: lookIn, lookAt: Excel.XlLookAt.xlPart, searchOrder: searchOrder, searchDirection: Excel.XlSearchDirection.xlNext, matchCase: matchCase, matchByte: false);
        }

        /// <summary>
        /// Determines if the Range contains a certain string and returns true or false. 
        /// </summary>
        /// <param name="searchRange">Range - The range to search within.</param>
        /// <param name="what">String - The string to search for.</param>
        /// <param name="lookIn">XlFindLookIn.  Indicates whether to look in formulas or values.</param>
        /// <param name="searchOrder">XlSearchOrder.  Denotes whether to search in a row-wise or column-wise fashion.</param>
        /// <param name="matchCase">True - the case of the search string matters when searching.</param>
        /// <returns>True - if the search criteria is found in the Range.</returns>
        public static bool ContainsString(this Excel.Range searchRange, string what, Excel.XlFindLookIn lookIn, Excel.XlSearchOrder searchOrder = Excel.XlSearchOrder.xlByRows, bool matchCase = false)
        {
            Excel.Range found = searchRange.FindString(what, lookIn, searchOrder, matchCase);
            // Range.Find keeps its LookIn, LookAt, SearchOrder and MatchCase arguments for the
            // next Find in the session, and the Find dialog shows them too. This throw-away call
            // resets those settings to formulas, by columns and case-insensitive after the real
            // search. Its result is ignored, and it must stay after the search whose result is
            // kept.
            FindString(searchRange.GetFirstCell(), String.Empty, Excel.XlFindLookIn.xlFormulas, Excel.XlSearchOrder.xlByColumns, false);
            return found != null;
        }

        /// <summary>
        /// Replaces all instances of the string what into the string byWhat within the searchRange.  This is a very basic operation.  
        /// </summary>
        /// <param name="searchRange">The range to perform the string replacement operation.</param>
        /// <param name="what">The search critera.</param>
        /// <param name="byWhat">The string to use for replacement.</param>
        public static void ReplaceString(this Excel.Range searchRange, string what, string byWhat)
        {
            if (searchRange == null || what == null || byWhat == null)
                return;
            searchRange.Replace(what, byWhat, Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByColumns, true, false, Type.Missing, Type.Missing);
        }

        #endregion

        #region -- Range Look-Up --

        /// <summary>
        /// Determines if a Range is considered a single cell.
        /// </summary>
        /// <param name="range">The Range to check if it has a single cell.</param>
        /// <returns>True- if the Range have only one cell; false otherwise.</returns>
        public static bool IsSingleCell(this Excel.Range range)
        {
            if (range == null)
                return false;
            try
            {
                return range.Count == 1;
            }
            catch
            {
                // Count can throw on very large ranges, such as a whole worksheet, where the cell
                // count exceeds what Count can hold. Rows and Columns are checked separately as a
                // fallback.
                return range.Rows.Count == 1 && range.Columns.Count == 1;
            }
        }
        /// <summary>
        /// Gets the cell in the upper left most position in the range.
        /// </summary>
        /// <param name="range">The range to get the first cell for.</param>
        /// <returns>The first cell in the range or null if range is null.</returns>
        public static Excel.Range GetFirstCell(this Excel.Range range)
        {
            // Indexing is 1-based and relative to the range's top-left cell.
            return range == null ? null : (Excel.Range)range[1, 1];
        }

        /// <summary>
        /// Gets the cell in the bottom right most position in the range.
        /// </summary>
        /// <param name="range">The range to get the last cell for.</param>
        /// <returns>The last cell in the range.</returns>
        public static Excel.Range GetLastCell(this Excel.Range range)
        {
            // For a multi-area range, Rows and Columns describe only the first area.
            return (Excel.Range)range[range.Rows.Count, range.Columns.Count];
        }

        /// <summary>
        /// Gets the bottom most cell in the column of the array formula that the range belongs to.
        /// </summary>
        public static Excel.Range GetLastCellInArrayColumn(this Excel.Range range)
        {
            // The row count comes from the whole array formula block. The offset is taken from
            // this range's own top-left cell and adjusted by the distance to the block's top row,
            // so the result is the block's last row in this range's first column.
            var numRows = range.CurrentArray.Rows.Count;
            return range.Cells[range.CurrentArray.Row - range.Row + numRows, 1] as Excel.Range;
        }

        /// <summary>
        /// Gets the first cell address of the supplied range in A1 notation.
        /// </summary>
        /// <param name="range">The range to get the first cell address for.</param>
        /// <returns>The first cell in the range or null if range is null.</returns>
        public static string GetFirstCellAddress(this Excel.Range range)
        {
            return GetFirstCell(range).SafeGetAddress();
        }

        /// <summary>
        /// Retrieves whether or not the range is a Vertical Array (i.e.: Array - 25x1). 
        /// </summary>
        /// <param name="range">The range to evaluate if it is considered an array.</param>
        /// <returns>True if the range is an array or false if otherwise.</returns>
        public static bool IsVerticalArray(this Excel.Range range)
        {
            // The Count > 1 test rules out a single cell, which has one row and one column.
            return (range.Count > 1) && (range.Rows.Count > 1) && (range.Columns.Count == 1);
        }

        /// <summary>
        /// Determines if a Range actually contains more than a single row. Returns false for an array column.
        /// </summary>
        /// <param name="range">The Range to check if it has multiple rows.</param>
        /// <returns>True- if the Range have more than one row; false otherwise.</returns>
        public static bool ContainsMultipleRows(this Excel.Range range)
        {
            return range.Count > 1 && range.Rows.Count > 1;
        }

        /// <summary>
        /// Determines if a Range actually contains more than a single column.
        /// </summary>
        /// <param name="range">The Range to check if it has multiple columns.</param>
        /// <returns>True- if the Range have more than one column; false otherwise.</returns>
        public static bool ContainsMultipleColumns(this Excel.Range range)
        {
            return range.Count > 1 && range.Columns.Count > 1;
        }

        #endregion

        #region -- Get value(s) for Range --

        /// <summary>
        /// Retreives the text contents of a range as a series of strings separated by commas. 
        /// </summary>
        /// <param name="range"></param>
        /// <returns></returns>
        public static string GetContentAsString(this Excel.Range range)
        {
            var sb = new StringBuilder();
            var contents = range.GetContents<string>();
            bool isFirst = true;
            foreach (var val in contents)
            {
                // Empty strings are skipped so that blank text cells leave no doubled commas. For
                // example, "a", "", "b" gives "a,b".
                if (val.Equals(String.Empty)) continue;
                if (!isFirst) sb.Append(",");
                sb.Append(val);
                isFirst = false;
            }
            return sb.ToString();
        }

        /// <summary>
        /// Gets the contents of the cell/cells in the range and returns them
        /// </summary>
        /// <typeparam name="T">The type of objects to retrieve from the range.  It converts from object on the conversion is implemented by the receiving class, and that must be conversion-safe.</typeparam>
        /// <param name="range">The range of cells to get the values of</param>
        /// <returns>The cell contents or null if the specified type could not be converted to</returns>
        public static IEnumerable<T> GetContents<T>(this Excel.Range range)
        {
            List<T> retval = new List<T>();

            // A single cell's Value2 is a scalar, not an array, so it must be handled apart from
            // the object[,] path below. This branch reads Value2 while the array path reads Value,
            // so dates and currency may convert differently in the two cases.
            if (range.Count == 1)
            {
                // only one value...so not an array, just a single value
                if ((range.Value2 == null))
                {
                    return retval;
                }
                try
                {
                    // A value that cannot be converted to T is logged and skipped, so the result
                    // can be shorter than the cell count. It never contains null entries.
                    retval.Add((T)Convert.ChangeType(range.Value2, typeof(T)));
                }
                catch (Exception ex)
                {
                    BelreVo.Utilities.Office.OfficeLogger.Debug(String.Concat("GetContents failed for range: ", range.SafeGetAddress(true)), ex);
                }
            }
            else
            {
                // more than one value...so it is an array
                object[,] values = range.Value as object[,];

                // A multi-area range can yield a non-array Value, which gives an empty list here.
                if (values == null)
                {
                    return new List<T>();
                }

                // Excel returns a 1-based array for multi-cell values, so the upper bound equals
                // the count. For example, a 3x2 range gives bounds 3 and 2, and the loops run from
                // 1 to 3 and from 1 to 2.
                long rowCount = values.GetUpperBound(0);
                long columnCount = values.GetUpperBound(1);

                for (long row = 1; row <= rowCount; row++)
                {
                    for (long column = 1; column <= columnCount; column++)
                    {
                        object value = values[row, column];
                        // Empty cells come back as null and are left out. The order is row by row,
                        // left to right within each row.
                        if (value != null)
                        {
                            try
                            {
                                retval.Add((T)Convert.ChangeType(value, typeof(T)));
                            }
                            catch (Exception ex)
                            {
                                OfficeLogger.Debug(String.Concat("Get Contents failed for range: ", range.SafeGetAddress(true)), ex);
                            }
                        }
                    }
                }
            }

            return retval;
        }

        #endregion

        #region -- Array Formula  --

        /// <summary>
        /// Gets the formula array of the cell/cells in the range and returns them 
        /// </summary>
        /// <param name="range">The range of cells to get the values of</param>
        /// <returns>Array contents</returns>
        [DebuggerStepThrough]
        public static string SafeGetFormulaArray(this Excel.Range range)
        {
            try
            {
                return range.FormulaArray as string;
            }
            catch (Exception ex)
            {
                OfficeLogger.Warn("Unable to get formula array for range " + range.SafeGetAddress(true), ex);
                return null;
            }
        }
        #endregion

        #region -- Activation --

        /// <summary>
        /// Activates the workbook that contains the supplied range. Errors are logged.
        /// </summary>
        /// <param name="range">The range whose workbook gets activated.</param>
        [DebuggerStepThrough]
        public static void SafeActivateWorkbook(this Excel.Range range)
        {
            try
            {
                // Parent is dynamic. A range's parent is its worksheet, and a worksheet's parent
                // is its workbook. Any other shape throws and is logged.
                Excel._Worksheet sheet = range.Parent;
                Excel._Workbook book = sheet.Parent;
                book.Activate();
            }
            catch (Exception ex)
            {
                OfficeLogger.Warn("Unable to activate workbook for designated range. ", ex);
            }
        }
        #endregion

        #region -- Cell Type --

        /// <summary>
        /// Gets a subset of cells in the range that match the specified type.  This is a wrapper around Specialcells and errors are logged.
        /// </summary>
        /// <remarks>
        /// This is a safe method to call unlike the native Excel Range.SpecialCells.
        /// </remarks>
        /// <param name="range">The range to search for 'special' cells.</param>
        /// <param name="type">The type of cell to search for</param>
        /// <param name="value">a limiting parameter that can be used in the Case statement</param>
        /// <returns>Range.  The new range in which the type of cells specified is in.</returns>
        [DebuggerStepThrough]
        public static Excel.Range GetSpecialCells(this Excel.Range range, Excel.XlCellType type, object value = null)
        {
            Excel.Range retVal = null;
            try
            {
                if (range == null)
                    return retVal;
                // SpecialCells throws when no cell matches, so "no match" comes back as null. A
                // null value omits the optional Value argument rather than passing null.
                retVal = value == null ? range.SpecialCells(type, Type.Missing) : range.SpecialCells(type, value);
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug("Unable to return cells that match a type criteria for range " + range.SafeGetAddress(true), ex);
            }
            return retVal;
        }
        #endregion

        #region -- Excel Workbook Extensions --

        /// <summary>
        /// Retrieves the parent Excel.Workbook of the supplied range. 
        /// </summary>
        /// <param name="range"></param>
        /// <returns>Excel.Workbook</returns>
        public static Excel.Workbook GetParentWb(this Excel.Range range)
        {
            if (range == null)
                return null;
            Excel.Worksheet ws = range.Worksheet;
            return ws == null ? null : ws.Parent as Excel.Workbook;
        }

        /// <summary>
        /// Indicates if the range supplied is indeed all the cells within the worksheet that it exists
        /// </summary>
        /// <param name="range"></param>
        /// <returns></returns>
        public static bool IsAllCellsOnWorksheet(this Excel.Range range)
        {
            var sheet = range.Parent as Excel._Worksheet;
            if (sheet == null)
                return false;
            // Both addresses are relative and sheet-local, so matching strings mean the range
            // covers every cell of its sheet.
            return sheet.Cells.SafeGetAddress() == range.SafeGetAddress();
        }

        /// <summary>
        /// Determines the file format of the Excel workbook object based on the directory file extension. The file extension should be recognized.
        /// </summary>
        /// <param name="workbook"></param>
        /// <returns></returns>
        public static Excel.XlFileFormat GetFileFormat(this Excel.Workbook workbook)
        {

            try
            {
                string bookName = workbook.Name;
                // A workbook that has never been saved has a name with no extension. It defaults
                // to the .xlsx format, as do unknown extensions and any failure.
                if (!System.IO.Path.HasExtension(bookName))
                    return Excel.XlFileFormat.xlOpenXMLWorkbook;
                string extension = System.IO.Path.GetExtension(bookName);
                if (extension == null)
                    return Excel.XlFileFormat.xlOpenXMLWorkbook;

                // The lowercase comparison lets ".XLS" and ".xls" match the same case.
                extension = extension.ToLower();
                switch (extension)
                {
                    case ".xls": return Excel.XlFileFormat.xlWorkbookNormal;
                    case ".xlsx": return Excel.XlFileFormat.xlOpenXMLWorkbook;
                    case ".xlsm": return Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled;
                    default: return Excel.XlFileFormat.xlOpenXMLWorkbook;
                }
            }
            catch
            {
                return Excel.XlFileFormat.xlOpenXMLWorkbook;
            }

        }


        /// <summary>
        /// Retrieves the Last Save Time of the supplied Excel Book.  Wrap the function in a Try / Catch as some templates may throw exceptions is this retrieval.
        /// </summary>
        /// <param name="workbook">Excel.Workbook - the workbook to get the last save time from.</param>
        /// <returns>string - Formatted as: Sun, Jun 10, 2007 2:44 PM</returns>
        [DebuggerStepThrough]
        public static string GetLastSaveTime(this Excel.Workbook workbook)
        {
            try
            {
                // Reading this property throws for some documents, so failures give an empty
                // string.
                return OfficeUtilities.GetDocumentPropertyValue((Office.DocumentProperty)workbook.BuiltinDocumentProperties[Constants.BuiltinDocumentProperty.LastSaveTime]);
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug("GetLastSaveTime failed", ex);
                return String.Empty;
            }
        }

        /// <summary>
        /// Retrieves the style requested from the workbook, where the name of the style is the supplied stylename.
        /// </summary>
        /// <param name="workbook"></param>
        /// <param name="styleName"></param>
        /// <returns></returns>
        [DebuggerStepThrough]
        public static Excel.Style GetStyle(this Excel.Workbook workbook, string styleName)
        {
            try
            {
                return workbook.Styles[styleName];
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Indicates if the designated workbook is a brand new workbook or not (hasn't been saved at all yet).
        /// A new workbook would not yet have a file savepath associated with it, which is likely to throw an exception when referenced (when trying to save)
        /// and a new workbook would not be purged until it was saved.  Similarly, a new workbook is lazily created and doesn't have a last save
        /// time. 
        /// </summary>
        /// <param name="workbook"></param>
        /// <returns></returns>
        public static bool IsNewWorkbook(this Excel.Workbook workbook)
        {
            // A null workbook reports false, not new.
            if (workbook == null)
                return false;
            string lastSaveTime = "";
            string filePath = "";
            try
            {
                // The workbook counts as new only when both the last save time and the path are
                // empty. A failed read leaves "" in place, so an error on both reads also reports
                // the workbook as new.
                lastSaveTime = OfficeUtilities.GetDocumentPropertyValue((Office.DocumentProperty)workbook.BuiltinDocumentProperties["last save time"]);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            try
            {
                filePath = workbook.Path;
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            return String.IsNullOrEmpty(lastSaveTime) && String.IsNullOrEmpty(filePath);
        }

        #endregion
    }
}
