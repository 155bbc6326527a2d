namespace BelreVo.Utilities.Office.Excel
{
   using System;
   using System.Collections.Generic;
   using System.Linq;
   using Microsoft.Office.Interop.Excel;

   /// <summary>
   /// What ExcelApplication offers on the application's state, sheets, names, ranges and arrays
   /// (LEO's refresh and workbook tools ask these of it).
   /// </summary>
   public partial class ExcelApplication
   {
      /// <summary>The status bar's text; false gives it back to Excel.</summary>
      public object StatusBar
      {
         get { return this.XLApp.StatusBar; }
         set { this.XLApp.StatusBar = value; }
      }

      public XlEnableCancelKey EnableCancelKey
      {
         get { return this.XLApp.EnableCancelKey; }
         set { this.XLApp.EnableCancelKey = value; }
      }

      /// <summary>The selection when it is a range; null otherwise.</summary>
      public Range SelectedRange => this.XLApp.Selection as Range;

      /// <summary>The cell whose formula calls the function being calculated; null outside one.</summary>
      public Range Caller => this.XLApp.Caller as Range;

      public string ActiveWorksheetName => ActiveWorksheet?.Name;

      /// <summary>The active workbook's worksheets whose contents are protected.</summary>
      public IEnumerable<Worksheet> ProtectedWorksheets => SheetsInActiveWorkbook == null
         ? Enumerable.Empty<Worksheet>()
         : GetWorksheets(SheetsInActiveWorkbook).Where(sheet => sheet.ProtectContents);

      public static string GetSheetName(object sheet)
      {
         return ((dynamic)sheet).Name;
      }

      public static string[] GetSheetNames(Sheets sheets)
      {
         return sheets == null ? new string[0] : sheets.Cast<object>().Select(GetSheetName).ToArray();
      }

      public void ActivateSheetByName(string name)
      {
         ActivateSheet(this.XLApp.ActiveWorkbook.Sheets[name]);
      }

      /// <summary>Selects the sheet; replace false adds it to the sheets selected.</summary>
      public void SelectSheet(object sheet, bool replace)
      {
         ((dynamic)sheet).Select(replace);
      }

      /// <summary>An open workbook by name (or full name), in any case when ignoreCase.</summary>
      public Workbook FindOpenWorkbook(string name, bool ignoreCase)
      {
         var comparison = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
         return this.XLApp.Workbooks.Cast<Workbook>()
            .FirstOrDefault(workbook => string.Equals(workbook.Name, name, comparison) || string.Equals(workbook.FullName, name, comparison));
      }

      /// <summary>Opens a workbook, repairing it or extracting its data as corruptLoad asks.</summary>
      public Workbook OpenWorkbook(string filePath, XlCorruptLoad corruptLoad)
      {
         return this.XLApp.Workbooks.Open(filePath, CorruptLoad: corruptLoad);
      }

      /// <summary>Asks where to save the active workbook; null when the user cancels.</summary>
      public string ShowSaveAsDialog()
      {
         return this.XLApp.GetSaveAsFilename(this.XLApp.ActiveWorkbook?.Name) as string;
      }

      public void SaveAsWorkbook(string fullName)
      {
         this.XLApp.ActiveWorkbook.SaveAs(fullName);
      }

      public Range Intersect(Range first, Range second)
      {
         if (first == null || second == null || first.Worksheet.Name != second.Worksheet.Name)
         {
            return null;
         }
         return this.XLApp.Intersect(first, second);
      }

      public bool RangesIntersect(Range first, Range second)
      {
         return Intersect(first, second) != null;
      }

      /// <summary>The part of the range within its sheet's used range.</summary>
      public Range RangeInUse(Range range)
      {
         return range == null ? null : Intersect(range, range.Worksheet.UsedRange);
      }

      /// <summary>The range's cells that hold numbers or text that are no formulas; null when none.</summary>
      public Range FindNumericAndTextualConstants(Range range)
      {
         try
         {
            return range?.SpecialCells(XlCellType.xlCellTypeConstants, XlSpecialCellsValue.xlNumbers | XlSpecialCellsValue.xlTextValues);
         }
         catch (Exception)
         {
            // SpecialCells fails when no cell is found.
            return null;
         }
      }

      /// <summary>Whether any cell of the range spills a dynamic array or is spilled into.</summary>
      public bool HasAnySpilledRange(Range range)
      {
         return range != null && IsDynamicArrayAware && range.Cells.Cast<Range>().Any(cell => GetRangeSpillType(cell) != SpillType.Nonspilled);
      }

      /// <summary>
      /// IsDynamicArrayAware is read from Excel each time it is asked: nothing is kept to reset.
      /// </summary>
      public void ResetIsDynamicArrayAware()
      {
      }

      /// <summary>The dynamic array that the cell spills (or is spilled into) becomes an array formula.</summary>
      public void ConvertDynamicToCSEArray(Range range)
      {
         var parent = GetSpillParent(range) ?? range;
         var spill = GetSpillingToRange(parent);
         if (spill == null)
         {
            return;
         }
         string formula = ((dynamic)parent).Formula2;
         spill.FormulaArray = formula;
      }

      /// <summary>The cell's array formula becomes a dynamic array in the array's top-left cell.</summary>
      public void ConvertCSEToDynamicArray(Range range)
      {
         var array = Array(range);
         if (array == null)
         {
            return;
         }
         string formula = array.FormulaArray;
         array.ClearContents();
         ((dynamic)array.Cells[1, 1]).Formula2 = formula;
      }

      /// <summary>Removes the data validation whose error title is the given one from the sheets' cells; how many cells lost it.</summary>
      public int ClearValidation(IEnumerable<_Worksheet> sheets, string errorTitle)
      {
         var cleared = 0;
         foreach (var sheet in sheets)
         {
            Range validated;
            try
            {
               validated = sheet.UsedRange.SpecialCells(XlCellType.xlCellTypeAllValidation);
            }
            catch (Exception)
            {
               // No cell of the sheet has validation.
               continue;
            }
            foreach (Range cell in validated.Cells)
            {
               if (errorTitle.Equals(cell.Validation.ErrorTitle))
               {
                  cell.Validation.Delete();
                  cleared++;
               }
            }
         }
         return cleared;
      }

      /// <summary>
      /// A rule for deleting names: a name is deleted when the test holds for it and one of the
      /// strings; DeletionCount counts those deleted.
      /// </summary>
      public class NameDeletionInterface
      {
         public NameDeletionInterface(string[] strings, Func<string, string, bool> test)
         {
            Strings = strings;
            Test = test;
         }

         public string[] Strings { get; }

         public Func<string, string, bool> Test { get; }

         public int DeletionCount { get; internal set; }

         internal bool Applies(string name) => Strings.Any(text => Test(name, text));
      }

      /// <summary>Deletes the active workbook's names that one of the rules applies to (the first such rule counts it).</summary>
      public void RemoveNamesWithMultipleRules(IEnumerable<NameDeletionInterface> rules)
      {
         foreach (var name in this.XLApp.ActiveWorkbook.Names.Cast<Name>().ToList())
         {
            var rule = rules.FirstOrDefault(candidate => candidate.Applies(name.Name));
            if (rule != null)
            {
               name.Delete();
               rule.DeletionCount++;
            }
         }
      }

      /// <summary>
      /// Shows the workbook's hidden worksheets while it lives and hides them again when disposed.
      /// </summary>
      public class UnhideWorksheetsAndStoreHiddenStates : IDisposable
      {
         private readonly List<KeyValuePair<Worksheet, XlSheetVisibility>> _hidden;

         public UnhideWorksheetsAndStoreHiddenStates(Workbook workbook)
         {
            _hidden = workbook.Worksheets.Cast<Worksheet>()
               .Where(sheet => sheet.Visible != XlSheetVisibility.xlSheetVisible)
               .Select(sheet => new KeyValuePair<Worksheet, XlSheetVisibility>(sheet, sheet.Visible)).ToList();
            foreach (var sheet in _hidden)
            {
               sheet.Key.Visible = XlSheetVisibility.xlSheetVisible;
            }
         }

         public void Dispose()
         {
            foreach (var sheet in _hidden)
            {
               sheet.Key.Visible = sheet.Value;
            }
         }
      }

      public Microsoft.Office.Core.DocumentProperty GetDocumentProperty(string name, Workbook workbook)
      {
         var properties = workbook?.CustomDocumentProperties as Microsoft.Office.Core.DocumentProperties;
         return properties?.Cast<Microsoft.Office.Core.DocumentProperty>().FirstOrDefault(property => property.Name == name);
      }

      public void SetDocumentProperty(string name, object value, Microsoft.Office.Core.MsoDocProperties type, Workbook workbook)
      {
         var property = GetDocumentProperty(name, workbook);
         if (property != null)
         {
            property.Value = value;
            return;
         }
         ((Microsoft.Office.Core.DocumentProperties)workbook.CustomDocumentProperties).Add(name, false, type, value);
      }
   }
}
