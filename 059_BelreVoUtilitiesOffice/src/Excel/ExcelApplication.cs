namespace BelreVo.Utilities.Office.Excel
{
   using System;
   using System.Collections.Generic;
   using System.Linq;
   using System.Diagnostics;
   using System.Runtime.InteropServices;
   using Microsoft.Office.Interop.Excel;

   /// <summary>
   /// Excel's wrapper, as PowerPointApplication and WordApplication are PowerPoint's and Word's:
   /// the application object of the host and what the program asks of it.
   /// </summary>
   public partial class ExcelApplication : OfficeApplication
   {
      public ExcelApplication(object app) : base(app)
      {
      }

      protected Application ExcelApp => XLApp;

      protected Application XLApp
      {
         get
         {
            return OfficeApp as Application;
         }
      }

      /// <summary>
      /// Whether this Excel has the option FormatStaleValues (newer versions only).
      /// </summary>
      public bool HasStaleValuesFeature
      {
         get
         {
            try
            {
               object unused = ((dynamic)this.OfficeApp).FormatStaleValues;
               return true;
            }
            catch
            {
               return false;
            }
         }
      }

      public Application GetApp()
      {
         return XLApp;
      }

      public override OfficeAppInfo GetOfficeAppInfo()
      {
         try
         {
            this.CheckContext();
            return new OfficeAppInfo(this.XLApp.Name, this.XLApp.Version, "XLMAIN");
         }
         catch (Exception e)
         {
            this.HandleError(e);
            return null;
         }
      }

      [DebuggerStepThrough]
      public override bool AppIsValid()
      {
         try
         {
            return this.OfficeApp != null && this.OfficeApp is Application;
         }
         catch
         {
            return false;
         }
      }

      public override IntPtr Hwnd
      {
         get
         {
            try
            {
               return new IntPtr(this.XLApp.Hwnd);
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return IntPtr.Zero;
            }
         }
      }

      public override bool IsSingleDocumentInterface
      {
         get
         {
            return true;
         }
      }

      public override void Save()
      {
         try
         {
            this.CheckContext();
            this.XLApp.ActiveWorkbook?.Save();
         }
         catch (Exception e)
         {
            this.HandleError(e);
         }
      }

      public override bool DisplayFullScreen
      {
         get
         {
            try
            {
               return this.XLApp.DisplayFullScreen;
            }
            catch (Exception e)
            {
               this.HandleError(e);
               return false;
            }
         }
      }

      [DebuggerStepThrough]
      protected override void DummyOpCheckBusy()
      {
         // Reading and writing back a setting is refused while Excel is busy or a cell is edited.
         this.XLApp.DisplayAlerts = this.XLApp.DisplayAlerts;
      }

      #region Application state

      public Workbook ActiveWorkbook => this.XLApp.ActiveWorkbook;

      public bool HasActiveWorkbook => this.XLApp.ActiveWorkbook != null;

      public string ActiveWorkbookName => this.XLApp.ActiveWorkbook?.Name;

      public dynamic ActiveSheet => this.XLApp.ActiveSheet;

      public Worksheet ActiveWorksheet => this.XLApp.ActiveSheet as Worksheet;

      public Range ActiveCell => this.XLApp.ActiveCell;

      public bool HasActiveCell => this.XLApp.ActiveCell != null;

      /// <summary>The active cell's address on its sheet ($A$1); "" without one.</summary>
      public string ActiveCellAddress => this.XLApp.ActiveCell?.get_Address(true, true, XlReferenceStyle.xlA1, Type.Missing, Type.Missing) ?? "";

      /// <summary>The active cell's value as text; "" without one.</summary>
      public string ActiveCellValue => HasActiveCell ? CellValue(ActiveCell) : "";

      /// <summary>Whether the active cell holds the #N/A error value.</summary>
      public bool IsActiveCellNA => this.XLApp.ActiveCell?.Value2 is int error && error == -2146826246;

      /// <summary>Whether the active cell lies in a range that a name of the active workbook refers to.</summary>
      public bool IsActiveCellInNamedRange
      {
         get
         {
            var cell = this.XLApp.ActiveCell;
            if (cell == null || this.XLApp.ActiveWorkbook == null)
            {
               return false;
            }

            foreach (Name name in this.XLApp.ActiveWorkbook.Names)
            {
               try
               {
                  var range = name.RefersToRange;
                  if (range.Worksheet.Name == cell.Worksheet.Name && this.XLApp.Intersect(range, cell) != null)
                  {
                     return true;
                  }
               }
               catch (Exception)
               {
                  // A name that refers to no range (a constant, a formula, #REF!).
               }
            }
            return false;
         }
      }

      /// <summary>Whether the active workbook has a sheet of that name.</summary>
      public bool WorksheetExists(string name)
      {
         if (this.XLApp.ActiveWorkbook == null)
         {
            return false;
         }

         foreach (object sheet in this.XLApp.ActiveWorkbook.Worksheets)
         {
            if (string.Equals(((Worksheet)sheet).Name, name, StringComparison.OrdinalIgnoreCase))
            {
               return true;
            }
         }
         return false;
      }

      public void SetActiveCellContents(string contents)
      {
         SetCellContents(contents, ActiveCell);
      }

      /// <summary>The shape of the array (classic or dynamic) a cell belongs to.</summary>
      public enum ArrayType
      {
         xlVertical,
         xlHorizontal,
         xl2D,
         xlSingleArrayValue,
         xlArrayUnknown
      }

      /// <summary>The shape of the active cell's array; xlArrayUnknown when it is in none.</summary>
      public ArrayType ActiveCellArrayType
      {
         get
         {
            var array = HasActiveCell ? Array(ActiveCell) ?? DynamicArray(ActiveCell) : null;
            if (array == null)
            {
               return ArrayType.xlArrayUnknown;
            }

            int rows = array.Rows.Count, columns = array.Columns.Count;
            if (rows > 1 && columns > 1)
            {
               return ArrayType.xl2D;
            }
            if (rows > 1)
            {
               return ArrayType.xlVertical;
            }
            return columns > 1 ? ArrayType.xlHorizontal : ArrayType.xlSingleArrayValue;
         }
      }

      public string DynamicArrayActiveCellFormula => HasActiveCell ? DynamicArrayAwareFormula(ActiveCell) : "";

      /// <summary>Whether Excel shows a workbook in protected view (read only until enabled).</summary>
      public bool IsInProtectedView
      {
         get
         {
            try
            {
               return ((dynamic)this.XLApp).ActiveProtectedViewWindow != null;
            }
            catch (Exception)
            {
               // An Excel without protected view.
               return false;
            }
         }
      }

      public bool IsActiveSheetProtected => ActiveWorksheet?.ProtectContents ?? false;

      /// <summary>Selects the cell that many rows and columns from the active one.</summary>
      public void MoveActiveCell(int rows, int columns)
      {
         ActiveCell?.get_Offset(rows, columns).Select();
      }

      /// <summary>Empties the selected range, or the active cell when no range is selected.</summary>
      public void ClearActiveRangeOrCellContents()
      {
         var range = SelectedRange ?? ActiveCell;
         if (range != null)
         {
            ClearRangeOrCellContents(range);
         }
      }

      public bool IsMultiCellRange(string address)
      {
         var range = SafeGetRange(address);
         return range != null && range.Cells.Count > 1;
      }

      /// <summary>
      /// The addresses of a range's cells, row by row, at most maxCount of them; with their sheet
      /// when withSheet is set.
      /// </summary>
      public List<string> GetRangeAddressList(string address, int maxCount, bool withSheet)
      {
         var addresses = new List<string>();
         var range = SafeGetRange(address);
         if (range == null)
         {
            return addresses;
         }

         foreach (Range cell in range.Cells)
         {
            if (addresses.Count >= maxCount)
            {
               break;
            }
            addresses.Add(withSheet ? SheetQualifiedAddress(cell) : cell.get_Address(true, true, XlReferenceStyle.xlA1, Type.Missing, Type.Missing));
         }
         return addresses;
      }

      /// <summary>
      /// Deletes the active workbook's names for which the check holds with one of the strings;
      /// how many were deleted.
      /// </summary>
      public int RemoveNamesFromActiveWorkbook(string[] strings, Func<Name, string, bool> check)
      {
         if (this.XLApp.ActiveWorkbook == null)
         {
            return 0;
         }

         var deleted = 0;
         foreach (var name in this.XLApp.ActiveWorkbook.Names.Cast<Name>().ToList())
         {
            if (strings.Any(s => check(name, s)))
            {
               name.Delete();
               deleted++;
            }
         }
         return deleted;
      }

      /// <summary>
      /// Enters again the formulas of the sheets' cells that name one of the functions, so that
      /// Excel resolves them anew (after names that hid them are deleted); wasProtected is set
      /// when a protected sheet had to be left as it is.
      /// </summary>
      public static void ReenterFormulas(IEnumerable<Worksheet> worksheets, string[] functionNames, ref bool wasProtected)
      {
         foreach (var sheet in worksheets)
         {
            if (sheet.ProtectContents)
            {
               wasProtected = true;
               continue;
            }

            Range formulas;
            try
            {
               formulas = sheet.UsedRange.SpecialCells(XlCellType.xlCellTypeFormulas);
            }
            catch (Exception)
            {
               // No formulas on the sheet.
               continue;
            }

            foreach (Range cell in formulas.Cells)
            {
               var formula = Convert.ToString(cell.Formula);
               if (functionNames.Any(function => formula.IndexOf(function, StringComparison.OrdinalIgnoreCase) >= 0))
               {
                  cell.Formula = formula;
               }
            }
         }
      }

      public Chart ActiveChart => this.XLApp.ActiveChart;

      /// <summary>
      /// The selected object: a Range while cells are selected. Setting a range selects it.
      /// </summary>
      public object Selection
      {
         get { return this.XLApp.Selection; }
         set
         {
            if (value is Range range)
            {
               SelectRange(range);
            }
         }
      }

      public Sheets SelectedSheetsInActiveWindow => this.XLApp.ActiveWindow?.SelectedSheets;

      public bool DisplayAlerts
      {
         get { return this.XLApp.DisplayAlerts; }
         set { this.XLApp.DisplayAlerts = value; }
      }

      public bool ScreenUpdating
      {
         get { return this.XLApp.ScreenUpdating; }
         set { this.XLApp.ScreenUpdating = value; }
      }

      public bool Interactive
      {
         get { return this.XLApp.Interactive; }
         set { this.XLApp.Interactive = value; }
      }

      public virtual XlCalculation Calculation
      {
         get { return this.XLApp.Calculation; }
         set { this.XLApp.Calculation = value; }
      }

      public XlCalculationInterruptKey CalculationInterruptKey
      {
         get { return this.XLApp.CalculationInterruptKey; }
         set { this.XLApp.CalculationInterruptKey = value; }
      }

      public Microsoft.Office.Core.MsoAutomationSecurity AutomationSecurity
      {
         get { return this.XLApp.AutomationSecurity; }
         set { this.XLApp.AutomationSecurity = value; }
      }

      /// <summary>
      /// True while a cell is being edited: Excel then refuses to change a setting such as
      /// Interactive.
      /// </summary>
      public bool IsInEditMode
      {
         get
         {
            try
            {
               this.XLApp.Interactive = this.XLApp.Interactive;
               return false;
            }
            catch (COMException)
            {
               return true;
            }
         }
      }

      /// <summary>
      /// True when the whole sheet is selected.
      /// </summary>
      public bool IsSelectedAllCells
      {
         get
         {
            var range = this.XLApp.Selection as Range;
            var sheet = range?.Worksheet;
            return sheet != null && range.Rows.Count == sheet.Rows.Count && range.Columns.Count == sheet.Columns.Count;
         }
      }

      #endregion

      #region Ranges

      /// <summary>
      /// A range by its address, on the active sheet or, as "Sheet!A1", on the sheet it names, or,
      /// as Excel gives an external address ("[Book1]Sheet1!$A$1"), on that workbook's sheet.
      /// </summary>
      public Range GetRange(string address)
      {
         if (string.IsNullOrEmpty(address))
         {
            return null;
         }

         var bang = address.LastIndexOf('!');
         if (bang > 0 && this.XLApp.ActiveWorkbook != null)
         {
            var sheetName = address.Substring(0, bang).Trim('\'', '=');
            var close = sheetName.StartsWith("[") ? sheetName.IndexOf(']') : -1;
            var book = close > 0 ? this.XLApp.Workbooks[sheetName.Substring(1, close - 1)] : this.XLApp.ActiveWorkbook;
            var sheet = (Worksheet)book.Worksheets[sheetName.Substring(close + 1)];
            return sheet.Range[address.Substring(bang + 1)];
         }

         return this.XLApp.Range[address.TrimStart('=')];
      }

      /// <summary>
      /// GetRange, with null for an address that names no range.
      /// </summary>
      public Range SafeGetRange(string address)
      {
         try
         {
            return GetRange(address);
         }
         catch (Exception e)
         {
            OfficeLogger.Debug("No range at " + address, e);
            return null;
         }
      }

      /// <summary>
      /// The address with its sheet ('Sheet 1'!$A$1) of a range given on the active sheet or on
      /// the sheet it names; null when the address names no range.
      /// </summary>
      public string GetFullAddressFromLocalAddress(string address)
      {
         var range = SafeGetRange(address);
         if (range == null)
         {
            return null;
         }

         return SheetQualifiedAddress(range);
      }

      private static string SheetQualifiedAddress(Range range)
      {
         var sheetName = range.Worksheet.Name;
         if (!sheetName.All(c => char.IsLetterOrDigit(c) || c == '_'))
         {
            sheetName = "'" + sheetName.Replace("'", "''") + "'";
         }
         return sheetName + "!" + range.get_Address(true, true, XlReferenceStyle.xlA1, Type.Missing, Type.Missing);
      }

      public void SelectRange(Range range)
      {
         if (range == null)
         {
            return;
         }

         var sheet = range.Worksheet;
         if (sheet != null && !ReferenceEquals(sheet, this.XLApp.ActiveSheet))
         {
            sheet.Activate();
         }

         range.Select();
      }

      public void SelectRangeByAddress(string address)
      {
         SelectRange(GetRange(address));
      }

      /// <summary>
      /// The active cell as Sheet!A1, each part anchored with $ as asked.
      /// </summary>
      public string ActiveCellFullAddress(bool rowAnchor, bool columnAnchor)
      {
         var cell = this.XLApp.ActiveCell;
         if (cell == null)
         {
            return string.Empty;
         }

         return cell.SafeGetFullAddress(rowAnchor, columnAnchor);
      }

      /// <summary>
      /// Writes a formula, or a value, into the cell.
      /// </summary>
      public void SetCellContents(string contents, Range cell)
      {
         cell.Formula = contents;
      }

      /// <summary>
      /// Writes a formula, or a value, into the cell at that address.
      /// </summary>
      public void SetCellContents(string contents, string address)
      {
         SetCellContents(contents, SafeGetRange(address));
      }

      /// <summary>The macro Excel runs when a cell is entered (Application.OnEntry).</summary>
      public string OnEntry => XLApp.OnEntry;

      /// <summary>
      /// The whole array when the cell is part of an array formula, otherwise null.
      /// </summary>
      public Range Array(Range cell)
      {
         try
         {
            return cell != null && (bool)cell.HasArray ? cell.CurrentArray : null;
         }
         catch (Exception)
         {
            return null;
         }
      }

      public enum SpillType
      {
         Nonspilled,
         Spilled,
         AllSpill
      }

      /// <summary>
      /// AllSpill when the cell holds a formula whose result spills, Spilled when the cell is
      /// filled by another cell's spill, Nonspilled otherwise.
      /// </summary>
      public SpillType GetRangeSpillType(Range cell)
      {
         try
         {
            dynamic dynamicCell = cell;
            if ((bool)dynamicCell.HasSpill)
            {
               return GetSpillingToRange(cell) != null ? SpillType.AllSpill : SpillType.Spilled;
            }
         }
         catch (Exception)
         {
            // An application without dynamic arrays knows no spill.
         }

         return SpillType.Nonspilled;
      }

      public Range GetSpillingToRange(Range cell)
      {
         try
         {
            dynamic dynamicCell = cell;
            return dynamicCell.SpillingToRange as Range;
         }
         catch (Exception)
         {
            return null;
         }
      }

      /// <summary>
      /// The cell whose formula spills into this cell, otherwise null.
      /// </summary>
      public Range GetSpillParent(Range cell)
      {
         try
         {
            dynamic dynamicCell = cell;
            return (bool)dynamicCell.HasSpill ? dynamicCell.SpillParent as Range : null;
         }
         catch (Exception)
         {
            return null;
         }
      }

      /// <summary>
      /// The dynamic array (spill) range the cell belongs to, otherwise null.
      /// </summary>
      public Range DynamicArray(Range cell)
      {
         try
         {
            dynamic dynamicCell = cell;
            return (bool)dynamicCell.HasSpill ? GetSpillingToRange(dynamicCell.SpillParent) : null;
         }
         catch (Exception)
         {
            return null;
         }
      }

      public bool IsArray(Range cell)
      {
         return Array(cell) != null || (IsDynamicArrayAware && DynamicArray(cell) != null);
      }

      /// <summary>
      /// Rows and columns from the top-left of the cell's array (or, with includeDynamicArrays, its
      /// spill range) to the cell; false, with -1 for both, when the cell belongs to none.
      /// </summary>
      public bool CellArrayOffsets(Range cell, out int rowOffset, out int columnOffset, bool includeDynamicArrays)
      {
         rowOffset = columnOffset = -1;
         var array = Array(cell) ?? (includeDynamicArrays ? DynamicArray(cell) : null);
         if (array == null)
         {
            return false;
         }

         rowOffset = cell.Row - array.Row;
         columnOffset = cell.Column - array.Column;
         return true;
      }

      public bool ActiveCellArrayOffsets(out int rowOffset, out int columnOffset, bool includeDynamicArrays)
      {
         return CellArrayOffsets(ActiveCell, out rowOffset, out columnOffset, includeDynamicArrays);
      }

      /// <summary>
      /// The cell's formula as the user sees it: its dynamic-array form where Excel has them.
      /// </summary>
      public string DynamicArrayAwareFormula(Range cell)
      {
         if (IsDynamicArrayAware)
         {
            try
            {
               return Convert.ToString(((dynamic)cell).Formula2);
            }
            catch (Exception)
            {
               // Read the classic formula below.
            }
         }

         return Convert.ToString(cell.Formula);
      }

      public string CellValue(Range cell)
      {
         return Convert.ToString(cell.Value2, System.Globalization.CultureInfo.CurrentCulture) ?? "";
      }

      /// <summary>
      /// The input message of the cell's data validation, or an empty string.
      /// </summary>
      public string CellValidationInputMessage(Range cell)
      {
         try
         {
            return Convert.ToString(((dynamic)cell).Validation.InputMessage) ?? "";
         }
         catch (Exception)
         {
            return "";
         }
      }

      /// <summary>
      /// What Excel makes of the expression, as text; Excel's error values throw. An expression that
      /// is empty (an argument a formula leaves out, such as =FDS's custom NA) is empty text.
      /// </summary>
      public string Evaluate(string expression)
      {
         if (string.IsNullOrEmpty(expression))
         {
            return "";
         }
         object result = ((dynamic)this.XLApp).Evaluate(expression);
         if (result is int)
         {
            throw new System.Runtime.InteropServices.COMException("Excel cannot evaluate " + expression, (int)result);
         }
         if (result is Range)
         {
            result = ((Range)result).Value2;
         }

         return Convert.ToString(result, System.Globalization.CultureInfo.CurrentCulture);
      }

      public bool TryEvaluate(string expression, ref string result)
      {
         try
         {
            result = Evaluate(expression);
            return true;
         }
         catch (Exception)
         {
            return false;
         }
      }

      public object Run(string macro)
      {
         return ((dynamic)this.XLApp).Run(macro);
      }

      /// <summary>
      /// The caption of Excel's active window; null when there is none.
      /// </summary>
      public string ActiveWindowCaption => this.XLApp.ActiveWindow?.Caption?.ToString();

      /// <summary>
      /// The handle of Excel's window with the caption; zero when there is none.
      /// </summary>
      public IntPtr GetWindow(string caption)
      {
         try
         {
            return new IntPtr(Convert.ToInt32(((dynamic)this.XLApp).Windows[caption].Hwnd));
         }
         catch (Exception)
         {
            return IntPtr.Zero;
         }
      }

      public bool IsInCutCopyMode()
      {
         try
         {
            return Convert.ToInt32(((dynamic)this.XLApp).CutCopyMode) != 0;
         }
         catch (Exception)
         {
            return false;
         }
      }

      public bool IsValidRange(string address)
      {
         try
         {
            return !string.IsNullOrEmpty(address) && GetRange(address) != null;
         }
         catch (Exception)
         {
            return false;
         }
      }

      /// <summary>
      /// The range from the first cell to the second, on the first cell's sheet.
      /// </summary>
      public Range GetRange(Range topLeft, Range bottomRight)
      {
         return topLeft.Worksheet.Range[topLeft, bottomRight];
      }

      /// <summary>
      /// Whether every cell of inner lies in outer.
      /// </summary>
      public bool IsRangeInside(Range outer, Range inner)
      {
         if (outer == null || inner == null || outer.Worksheet.Name != inner.Worksheet.Name)
         {
            return false;
         }

         foreach (Range innerArea in inner.Areas)
         {
            bool inside = false;
            foreach (Range outerArea in outer.Areas)
            {
               inside |= innerArea.Row >= outerArea.Row && innerArea.Column >= outerArea.Column
                         && innerArea.Row + innerArea.Rows.Count <= outerArea.Row + outerArea.Rows.Count
                         && innerArea.Column + innerArea.Columns.Count <= outerArea.Column + outerArea.Columns.Count;
            }
            if (!inside)
            {
               return false;
            }
         }

         return true;
      }

      /// <summary>
      /// Clears the contents of the cell, or of its whole merged area, which Excel clears only as one.
      /// </summary>
      public void ClearRangeOrCellContents(Range range)
      {
         dynamic dynamicRange = range;
         bool merged = false;
         try
         {
            merged = Equals(dynamicRange.MergeCells, true);
         }
         catch (Exception)
         {
            // No merged cells.
         }

         if (merged)
         {
            dynamicRange.MergeArea.ClearContents();
         }
         else
         {
            dynamicRange.ClearContents();
         }
      }

      /// <summary>
      /// Cells take any fill colour from Excel 2007 (12) on; before, only the palette's.
      /// </summary>
      public bool SupportsFillColor => OfficeAppInfo.ExtractMajorVersion(this.XLApp.Version) >= 12;

      /// <summary>
      /// Whether the active workbook is embedded in another document (it then has a container).
      /// </summary>
      public bool IsActiveWorkbookEmbedded
      {
         get
         {
            try
            {
               return HasActiveWorkbook && ((dynamic)this.XLApp.ActiveWorkbook).Container != null;
            }
            catch (Exception)
            {
               return false;
            }
         }
      }

      public dynamic WorksheetFunction => ((dynamic)this.XLApp).WorksheetFunction;

      public Range Union(Range first, Range second)
      {
         return ((dynamic)this.XLApp).Union(first, second);
      }

      #endregion

      #region Workbooks

      public Workbooks Workbooks => this.XLApp.Workbooks;

      /// <summary>
      /// A new workbook, made the active one; when it can't be added, null, or the error when
      /// throwOnError is set.
      /// </summary>
      public Workbook AddWorkbook(bool throwOnError = true)
      {
         try
         {
            return this.XLApp.Workbooks.Add();
         }
         catch (Exception e)
         {
            OfficeLogger.Error("Failed to add a workbook.", e);
            if (throwOnError)
            {
               throw;
            }
            return null;
         }
      }

      /// <summary>
      /// Adds a workbook (from the template file when one is given) and activates it, so that it
      /// saves properly; when the activation fails, the added workbook is returned all the same.
      /// </summary>
      public Workbook SafelyAddWorkbook(Workbook activeWorkbook, string sourceFileName = null)
      {
         var added = string.IsNullOrEmpty(sourceFileName) ? this.XLApp.Workbooks.Add() : this.XLApp.Workbooks.Add(sourceFileName);
         try
         {
            added.Activate();
         }
         catch (Exception e)
         {
            OfficeLogger.Error("Failed to activate the added workbook.", e);
         }
         return added;
      }

      /// <summary>
      /// Opens the workbook file; updateLinks as Excel's Workbooks.Open takes it (0: no update).
      /// </summary>
      public Workbook OpenWorkbook(string filePath, int updateLinks = 0)
      {
         return this.XLApp.Workbooks.Open(filePath, updateLinks);
      }

      /// <summary>
      /// Activates the open workbook of that name or full name; false when none is open.
      /// </summary>
      public bool ActivateWorkbook(string name)
      {
         foreach (Workbook workbook in this.XLApp.Workbooks)
         {
            if (string.Equals(workbook.Name, name, StringComparison.OrdinalIgnoreCase) ||
                string.Equals(workbook.FullName, name, StringComparison.OrdinalIgnoreCase))
            {
               workbook.Activate();
               return true;
            }
         }
         return false;
      }

      /// <summary>
      /// Closes the open workbook of that name or full name; false when none is open.
      /// </summary>
      public bool CloseWorkbook(string name, bool saveChanges)
      {
         foreach (Workbook workbook in this.XLApp.Workbooks)
         {
            if (string.Equals(workbook.Name, name, StringComparison.OrdinalIgnoreCase) ||
                string.Equals(workbook.FullName, name, StringComparison.OrdinalIgnoreCase))
            {
               workbook.Close(saveChanges);
               return true;
            }
         }
         return false;
      }

      /// <summary>
      /// Closes the active workbook; false when none is open.
      /// </summary>
      public bool CloseActiveWorkbook(bool saveChanges)
      {
         var workbook = this.XLApp.ActiveWorkbook;
         if (workbook == null)
         {
            return false;
         }
         workbook.Close(saveChanges);
         return true;
      }

      /// <summary>
      /// Pastes the clipboard onto the active sheet at the active cell; false when that fails.
      /// </summary>
      public bool PasteIntoActiveCell()
      {
         try
         {
            var sheet = this.XLApp.ActiveSheet as Worksheet;
            if (sheet == null)
            {
               return false;
            }
            sheet.Paste(this.XLApp.ActiveCell);
            return true;
         }
         catch (Exception e)
         {
            OfficeLogger.Error("Failed to paste into the active cell.", e);
            return false;
         }
      }

      /// <summary>
      /// The id of the workbook (the active one when none is given), kept in its custom property
      /// WorkbookId; a workbook without one is given a new id.
      /// </summary>
      public string GetWorkbookId(Workbook workbook = null)
      {
         workbook = workbook ?? this.XLApp.ActiveWorkbook;
         if (workbook == null)
         {
            return string.Empty;
         }

         var properties = (Microsoft.Office.Core.DocumentProperties)workbook.CustomDocumentProperties;
         foreach (Microsoft.Office.Core.DocumentProperty property in properties)
         {
            if (property.Name == WorkbookIdProperty)
            {
               return Convert.ToString(property.Value);
            }
         }

         var id = Guid.NewGuid().ToString();
         properties.Add(WorkbookIdProperty, false, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, id);
         return id;
      }

      private const string WorkbookIdProperty = "WorkbookId";

      #endregion

      #region Sheets

      /// <summary>
      /// The sheets of the active workbook, worksheets and chart sheets; null when none is open.
      /// </summary>
      public Sheets SheetsInActiveWorkbook => this.XLApp.ActiveWorkbook?.Sheets;

      /// <summary>
      /// The worksheets among the sheets, chart sheets left out.
      /// </summary>
      public static IEnumerable<Worksheet> GetWorksheets(Sheets sheets)
      {
         if (sheets == null)
         {
            yield break;
         }
         foreach (var sheet in sheets)
         {
            if (sheet is Worksheet worksheet)
            {
               yield return worksheet;
            }
         }
      }

      /// <summary>
      /// Selects (groups) the named sheets of the active workbook; all of its sheets when no name is given.
      /// </summary>
      public void SelectSheetsByName(IEnumerable<string> names)
      {
         var sheets = this.XLApp.ActiveWorkbook.Sheets;
         var list = names?.ToArray() ?? new string[0];
         SelectSheets(list.Length == 0 ? sheets : (Sheets)sheets[list]);
      }

      public static void SelectSheets(Sheets sheets)
      {
         sheets?.Select();
      }

      public static void ActivateSheet(object sheet)
      {
         (sheet as Worksheet)?.Activate();
      }

      #endregion

      #region Document properties

      /// <summary>
      /// The active workbook's custom property of that name, or null.
      /// </summary>
      public Microsoft.Office.Core.DocumentProperty GetDocumentProperty(string name)
      {
         var properties = this.XLApp.ActiveWorkbook?.CustomDocumentProperties as Microsoft.Office.Core.DocumentProperties;
         if (properties == null)
         {
            return null;
         }

         foreach (Microsoft.Office.Core.DocumentProperty property in properties)
         {
            if (property.Name == name)
            {
               return property;
            }
         }

         return null;
      }

      public void SetDocumentProperty(string name, object value, Microsoft.Office.Core.MsoDocProperties type)
      {
         var property = GetDocumentProperty(name);
         if (property != null)
         {
            property.Value = value;
            return;
         }

         var properties = (Microsoft.Office.Core.DocumentProperties)this.XLApp.ActiveWorkbook.CustomDocumentProperties;
         properties.Add(name, false, type, value);
      }

      public void DeleteDocumentProperty(string name)
      {
         GetDocumentProperty(name)?.Delete();
      }

      #endregion

      #region Host

      /// <summary>
      /// The Excel that the director's context holds.
      /// </summary>
      public static ExcelApplication GetActiveApplication()
      {
         return New<ExcelApplication>();
      }

      /// <summary>
      /// A new Excel, started for the caller: its LaunchedProgrammatically is true, so the caller
      /// knows to quit it when done.
      /// </summary>
      public static ExcelApplication StartNewExcelInstance()
      {
         return new ExcelApplication(new Application()) { LaunchedProgrammatically = true };
      }

      /// <summary>
      /// True when this wrapper started the Excel it holds (StartNewExcelInstance).
      /// </summary>
      public bool LaunchedProgrammatically { get; private set; }

      public bool Visible
      {
         get { return this.XLApp.Visible; }
         set { this.XLApp.Visible = value; }
      }

      public void Quit()
      {
         this.XLApp.Quit();
      }

      public string CurrentUserName => this.XLApp.UserName;

      /// <summary>
      /// True when the application knows dynamic arrays: its ranges have Formula2.
      /// </summary>
      public bool IsDynamicArrayAware
      {
         get
         {
            try
            {
               dynamic cell = this.XLApp.ActiveCell;
               var unused = cell.Formula2;
               return true;
            }
            catch (Exception)
            {
               return false;
            }
         }
      }

      /// <summary>
      /// True from Excel 16 on, whose builds take the newer chart types without crashing.
      /// </summary>
      public bool HasNewChartCrashFix => OfficeAppInfo.ExtractMajorVersion(this.XLApp.Version) >= 16;

      /// <summary>
      /// True from Excel 15 on, which shows each workbook in its own window: the floating sidebar is
      /// reparented as workbooks switch and can come back blank.
      /// </summary>
      public bool HasSidebarBlankOnReparentBug => OfficeAppInfo.ExtractMajorVersion(this.XLApp.Version) >= 15;

      /// <summary>
      /// Whether the rows or columns of the range at the address are hidden; null when it can't be read.
      /// </summary>
      public bool? IsRangeHidden(string address)
      {
         try
         {
            dynamic range = GetRange(address);
            return (bool)range.EntireRow.Hidden || (bool)range.EntireColumn.Hidden;
         }
         catch (Exception)
         {
            return null;
         }
      }

      #endregion

      #region Finding formulas

      /// <summary>
      /// What is done with each cell found; false stops the search.
      /// </summary>
      public delegate bool RangeFoundAction(Range range);

      /// <summary>
      /// The functions a search looks for (a cell is found when its formula calls one of them),
      /// the functions whose names begin with one of those but are not meant, and whether the
      /// search may set the workbook's search order from the arrays it finds.
      /// </summary>
      public class FormulaFindParams
      {
         public FormulaFindParams(string formulaName, List<string> excludedFormulas = null, bool shouldSetSearchOrder = true)
            : this(new[] { formulaName }, excludedFormulas, shouldSetSearchOrder)
         {
         }

         public FormulaFindParams(string[] formulaNames, List<string> excludedFormulas, bool shouldSetSearchOrder)
         {
            FormulaNames = formulaNames ?? new string[0];
            ExcludedFormulas = excludedFormulas ?? new List<string>();
            ShouldSetSearchOrder = shouldSetSearchOrder;
         }

         public string[] FormulaNames { get; }

         public List<string> ExcludedFormulas { get; }

         public bool ShouldSetSearchOrder { get; }

         /// <summary>
         /// True when the formula calls one of the functions: its name (any case) stands at the
         /// start of a name in the formula and is not the start of an excluded function's name.
         /// </summary>
         public bool Matches(string formula)
         {
            if (string.IsNullOrEmpty(formula) || !formula.StartsWith("="))
               return false;
            var text = formula.ToUpperInvariant();
            foreach (var name in FormulaNames.Where(n => !string.IsNullOrEmpty(n)).Select(n => n.ToUpperInvariant()))
            {
               for (var at = text.IndexOf(name, StringComparison.Ordinal); at >= 0; at = text.IndexOf(name, at + 1, StringComparison.Ordinal))
               {
                  if (at > 0 && (char.IsLetterOrDigit(text[at - 1]) || text[at - 1] == '_' || text[at - 1] == '.'))
                     continue;
                  var rest = text.Substring(at);
                  if (ExcludedFormulas.Any(excluded => rest.StartsWith(excluded.ToUpperInvariant(), StringComparison.Ordinal)))
                     continue;
                  return true;
               }
            }
            return false;
         }
      }

      /// <summary>
      /// The cells a search found (null when none) and how many formulas they hold (an array
      /// formula counts once).
      /// </summary>
      public class FindResults
      {
         public Range CodesFound { get; internal set; }

         public int CodeCount { get; internal set; }
      }

      /// <summary>
      /// The size of an array formula.
      /// </summary>
      public class ArrayDimensions
      {
         public ArrayDimensions(int rowCount, int colCount)
         {
            RowCount = rowCount;
            ColCount = colCount;
         }

         public int RowCount { get; }

         public int ColCount { get; }
      }

      /// <summary>
      /// Finds the cells of the range whose formulas the parameters look for, in the search order,
      /// and hands each to the action (until it answers false). Array formulas are counted once
      /// and their sizes kept by address in arrayCount.
      /// </summary>
      public FindResults FindFormulasInRange(FormulaFindParams findParams, Range range, RangeFoundAction performAction = null,
         XlSearchOrder searchOrder = XlSearchOrder.xlByRows, Dictionary<string, ArrayDimensions> arrayCount = null, bool userSelection = false)
      {
         var results = new FindResults();
         if (findParams == null || range == null)
            return results;

         var cells = range.Cells.Cast<Range>();
         if (searchOrder == XlSearchOrder.xlByColumns)
            cells = cells.OrderBy(cell => cell.Column).ThenBy(cell => cell.Row);
         var arraysSeen = new HashSet<string>();
         foreach (var cell in cells.ToList())
         {
            if (!(bool)cell.HasFormula || !findParams.Matches(Convert.ToString(cell.Formula)))
               continue;

            if ((bool)cell.HasArray)
            {
               Range array = cell.CurrentArray;
               var address = array.Address[false, false];
               if (!arraysSeen.Add(address))
                  continue;
               if (arrayCount != null)
                  arrayCount[cell.Worksheet.Name + "!" + address] = new ArrayDimensions(array.Rows.Count, array.Columns.Count);
            }

            results.CodeCount++;
            results.CodesFound = results.CodesFound == null ? cell : this.XLApp.Union(results.CodesFound, cell);
            if (performAction != null && !performAction(cell))
               break;
         }
         return results;
      }

      #endregion
   }
}
