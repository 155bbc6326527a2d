/*
 * Runs a numbered list of troubleshooting actions against the active Excel workbook through COM
 * interop, chosen by the full text of the action label passed to Run. Run opens a log topic, sends
 * the id to one private static helper and closes the topic, so every message a helper adds is
 * grouped under that action. The class keeps no fields; each helper reads live workbook state from
 * Globals.ExcelApplication. Helpers that edit many cells or names save Calculation, DisplayAlerts
 * or StatusBar, change them, and put them back in a finally block. The name-removal actions pass a
 * list of strings and one of the predicate methods here to RemoveNamesFromActiveWorkbook.
 */
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib;
using static BelreVo.TaskPane.Lib.Excel.FdsXlInterface;
using BelreVo.TaskPane.Panes.Troubleshooting.Controls;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows;
using Clipboard = System.Windows.Clipboard;
using Excel = Microsoft.Office.Interop.Excel;

// ReSharper disable once CheckNamespace

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    /// <summary>
    /// All members are static. Each call re-reads the workbook, so an action run twice sees the
    /// effects of the first run.
    /// </summary>
    public class ActionHandlerViewModel
    {

        /// <summary>
        /// Result type of CopyDialog as read in CopyCache. Unselected is the starting value there,
        /// and any result other than Xml or Sheet is logged as no cache being chosen.
        /// </summary>
        public enum CacheSheetSelection
        {
            Xml,
            Sheet,
            Unselected
        }

        /// <summary>
        /// The id must equal a case label exactly, number prefix and punctuation included, since
        /// the switch compares whole strings. For example, "3. Delete =FDS Cache" matches but "3.
        /// Delete =FDS cache" falls to default. The numbers in the labels do not follow the order
        /// of the cases, and nothing here relies on that order.
        /// </summary>
        public static void Run(string actionId)
        {
            // Opened before the try so that helper messages and the error text from the catch both
            // land inside this topic.
            TreeLogViewModel.Current.OpenTopic(actionId);

            try
            {
                // Every case logs a sidebar usage event first and then calls its helper, so the
                // event is recorded even when the helper fails.
                switch (actionId)
                {
                    case "11. Copy Cache to Clipboard":
                        TPLogger.LogSidebarEvent("HelpTabActions.CopyCacheToClipboard");
                        CopyCache();
                        break;

                    case "2. Delete =FDS Audit Validation Objects & Named Ranges":
                        TPLogger.LogSidebarEvent("HelpTabActions.DeleteAuditValidationAndNames");
                        RemoveLegacyAuditing();
                        break;

                    case "3. Delete =FDS Cache":
                        TPLogger.LogSidebarEvent("HelpTabActions.DeleteCacheSheet");
                        DeleteCachesheet();
                        break;

                    case "9. Delete All Named Ranges":
                        TPLogger.LogSidebarEvent("HelpTabActions.DeleteAllNamedRanges");
                        DeleteNamedRanges();
                        break;

                    case "10. Make All Worksheets Visible":
                        TPLogger.LogSidebarEvent("HelpTabActions.MakeSheetsVisible");
                        MakeAllSheetsVisible();
                        break;

                    case "5. Fix Corrupted ActiveFields":
                        TPLogger.LogSidebarEvent("HelpTabActions.FixCorruptedActiveFields");
                        FixCorruptActiveFields();
                        break;

                    case "1. Volatile Code Check":
                        TPLogger.LogSidebarEvent("HelpTabActions.VolatileCodeCheck");
                        VolatileCodeCheck();
                        break;

                    case "4. Resolve #REF errors":
                        TPLogger.LogSidebarEvent("HelpTabActions.ResolveRefErrors");
                        ResolveRefErrorCausedByFdsName();
                        break;

                    case "6. Remove All Conditional Formatting":
                        TPLogger.LogSidebarEvent("HelpTabActions.RemoveAllConditionalFormatting");
                        RemoveAllConditionalFormatting();
                        break;

                    case "7. Delete Third-party Add-in Named Ranges":
                        TPLogger.LogSidebarEvent("HelpTabActions.DeleteThirdPartyNames");
                        DeleteThirdPartyNames();
                        break;

                    case "8. Delete Named Ranges with Errors":
                        TPLogger.LogSidebarEvent("HelpTabActions.DeleteNamesWithError");
                        DeleteNamesWithError();
                        break;

                    case "12. Set direction of =FDS search order":
                        TPLogger.LogSidebarEvent("HelpTabActions.SetSearchOrder");
                        SetSearchOrder();
                        break;

                    case "13. Show ActiveField Restore Sheet":
                        TPLogger.LogSidebarEvent("HelpTabActions.ShowActiveFieldRestoreSheet");
                        ShowActiveFieldRestoreSheet();
                        break;

                    // An unmatched id changes nothing in the workbook. It only adds a message, and
                    // the topic is still closed afterwards.
                    default:
                        TreeLogViewModel.Current.AddMessage("ERROR: Actions.Run encountered unknown action " + actionId);
                        break;
                }
            }
            catch (Exception e)
            {
                // Only the exception message is kept. Any change a helper made before the throw
                // stays in the workbook, while helpers that use finally still restore calculation
                // and alert settings first.
                TreeLogViewModel.Current.AddMessage("ERROR: Actions.Run exception, " + actionId + " " + e.Message);
            }

            // Reached after both normal completion and a caught exception, so topics stay balanced
            // when actions run one after another.
            TreeLogViewModel.Current.CloseTopic();
        }

        /// <summary>
        /// Walks the user worksheets only and deletes the conditional formatting rules in each
        /// UsedRange. Protected sheets that have rules are listed instead of changed. For example,
        /// sheets with 2, 0 and 4 rules, where the third is protected, give n = 2 and a list
        /// holding the third sheet's name.
        /// </summary>
        private static void RemoveAllConditionalFormatting()
        {
            var excelApp = Globals.ExcelApplication;
            var excelApplication = excelApp.GetApp();

            if (excelApplication == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: 6. Remove All Conditional Formatting could not fetch Excel._Application");
                return;
            }

            if (excelApp.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            // Setting StatusBar to false hands the bar back to Excel. It is done before the loop
            // and again after the per-sheet progress texts.
            excelApplication.StatusBar = false;

            int n = 0;

            List<string> pList = new List<string>();

            foreach (Excel.Worksheet worksheet in excelApp.ActiveWorkbook.Worksheets)
            {
                if (!Shared.IsUserWorkheet(worksheet)) { continue; }

                excelApplication.StatusBar = "Removing all conditional formatting from " + worksheet.Name;

                Excel.Range range = worksheet.UsedRange;

                // A protected sheet with zero rules goes to the else branch, which adds 0 to the
                // count.
                if (worksheet.ProtectContents && range.FormatConditions.Count != 0)
                {
                    pList.Add(worksheet.Name);
                }
                else
                {
                    // The count is read before Delete because the collection is empty afterwards.
                    n += range.FormatConditions.Count;
                    range.FormatConditions.Delete();
                }
            }

            // One dialog is shown for all protected sheets, and then each skipped sheet name is
            // logged on its own line.
            if (pList.Count != 0)
            {
                CustomDialog.ShowMessage("Some worksheets in this workbook are protected.\nCould not remove conditional formatting from the protected worksheets.");
                TreeLogViewModel.Current.AddMessage("Could not remove conditional formatting from the following sheets, as they are protected:");
                foreach (var name in pList)
                {
                    TreeLogViewModel.Current.AddMessage("  - " + name);
                }
            }

            excelApplication.StatusBar = false;
            TreeLogViewModel.Current.AddMessage("Deleted " + n + " conditional formatting rules from the workbook");
        }



        /// <summary>
        /// Works only when XllInfo.IsLeo is true. It builds a COI event carrying a fixed action id
        /// and posts it to Globals.CoiDirector. Otherwise the XLL version is logged with an error.
        /// </summary>
        private static void VolatileCodeCheck()
        {
            if (XllInfo.IsLeo)
            {
                // The as cast yields null if the object does not implement ICoiEvent. In that case
                // nothing is posted and nothing is logged.
                var coiEvent = (new CoiEventImplClass() as BelreVo.Interop.CoiDirector.ICoiEvent);

                if (coiEvent != null)
                {
                    coiEvent.ActionID = "LEO.VolatileCodeCheck";
                    Globals.CoiDirector.PostCoiEvent(coiEvent);
                    TreeLogViewModel.Current.AddMessage("Performed Volatile Code Check");
                }
            }

            else
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Cannot perform volatile code check since =FDS 2.0 is not running; Xll version is " + XllInfo.Version);
            }

        }



        /// <summary>
        /// Any state other than xlSheetVisible, either hidden or very hidden, is switched to
        /// visible. n counts only the sheets that changed, so 5 sheets with one hidden and one very
        /// hidden log 2.
        /// </summary>
        private static void MakeAllSheetsVisible()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            int n = 0;

            foreach (var sheet in Globals.ExcelApplication.ActiveWorkbook.Worksheets)
            {
                Excel.Worksheet worksheet = sheet as Excel.Worksheet;  // better to use 'as' operator than bare cast in case cast fails
                if (worksheet == null) continue;

                if (worksheet.Visible != Excel.XlSheetVisibility.xlSheetVisible)
                {
                    worksheet.Visible = Excel.XlSheetVisibility.xlSheetVisible;
                    n++;
                }
            }

            TreeLogViewModel.Current.AddMessage("Changed visibility of " + n + " worksheets");
        }

        /// <summary>
        /// Reads the sheet-based cache. B1 must hold a version string that maps to "Sheet Cache".
        /// The text of the cell comments in column A, from A1 downward, is then joined with no
        /// separator and put on the clipboard.
        /// </summary>
        private static void CopyCachesheet()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not get active workbook");
                return;
            }

            Excel._Worksheet cacheSheet = StatisticsHandlerViewModel.ReturnCacheSheetFromWorkbook(Globals.ExcelApplication.ActiveWorkbook);

            if (cacheSheet == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not find cachesheet");
                return;
            }

            // Value2 returns a string only for text cells. An empty or numeric B1 gives null and
            // stops here.
            var versionString = cacheSheet.Range["B1", Type.Missing].Value2 as string;

            if (versionString == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: No version string - CopyCache only works on XML/=FDS 2.0 Cachesheets");
                return;
            }

            string version = StatisticsHandlerViewModel.GetSheetVersionFromVersionString(versionString);
            if (version == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Cannot copy cachesheet. Sheet version is unidentified; version string is " + versionString);
                return;
            }

            // Any other version name the lookup returns is refused, so only one cache layout is
            // ever read.
            if (version != "Sheet Cache")
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Cannot copy non-XML cachesheet. Sheet version is " + version);
                return;
            }

            StringBuilder cacheText = new StringBuilder();

            // This loop has no end condition and exits only through the breaks below. For example,
            // comments in A1 to A3 and none in A4 append three texts and stop at i = 4.
            for (int i = 1; ; ++i)
            {
                Excel.Range cell = (Excel.Range)cacheSheet.Range["A" + i, Type.Missing];

                // A cell with no comment, or a comment with empty text, marks the end of the cache
                // data.
                if (cell.Comment == null) { break; }

                string comment = cell.Comment.Text(Type.Missing, Type.Missing, Type.Missing);

                if (comment == null || comment.Equals("")) { break; }

                cacheText.Append(comment);
            }

            Clipboard.SetText(cacheText.ToString());

            TreeLogViewModel.Current.AddMessage("Copy operation complete");
        }

        /// <summary>
        /// Needs exactly one custom XML part in the cache namespace. Office collections are
        /// 1-based, so parts[1] is that single part. A count of zero or two or more is logged as an
        /// error.
        /// </summary>
        private static void CopyXMLCache()
        {
            Excel._Application excelApp = Globals.ExcelApplication.GetApp();

            if (excelApp.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not get active workbook");
                return;
            }

            var parts = excelApp.ActiveWorkbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache");

            if (parts.Count == 1)
            {
                Clipboard.SetText(parts[1].XML);
                TreeLogViewModel.Current.AddMessage("Copy operation complete");
            }

            else
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Unexpected number of XML caches: " + parts.Count);
            }
        }

        /// <summary>
        /// Picks the cache source. If both exist the user chooses in CopyDialog, if only one exists
        /// it is used directly, and if neither exists an error is logged.
        /// </summary>
        private static void CopyCache()
        {
            Excel._Application excelApp = Globals.ExcelApplication.GetApp();

            if (excelApp.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not get active workbook");
                return;
            }

            // True for any number of parts above zero. CopyXMLCache then still requires exactly
            // one, so two parts reach its error message.
            var xml =  excelApp.ActiveWorkbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache").Count > 0;
            var sheet = StatisticsHandlerViewModel.ReturnCacheSheetFromWorkbook(Globals.ExcelApplication.ActiveWorkbook) != null;

            if (xml && sheet)
            {
                CacheSheetSelection selection = CacheSheetSelection.Unselected;
                var dialog = new CopyDialog();
                dialog.ShowModalDialog();

                // The dialog is modal, so Result is read only after the user closes it.
                selection = dialog.Result;

                if (selection == CacheSheetSelection.Xml)
                {
                    CopyXMLCache();
                }

                else if (selection == CacheSheetSelection.Sheet)
                {
                    CopyCachesheet();
                }

                else
                {
                    TreeLogViewModel.Current.AddMessage("ERROR: No cachesheet selected");
                }
            }

            else if (xml)
            {
                CopyXMLCache();
            }

            else if (sheet)
            {
                CopyCachesheet();
            }

            else
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not find cachesheet or XML cache");
            }
        }

        /// <summary>
        /// Deletes every custom XML part in the cache namespace, then runs the workbook macro
        /// FDS_REMOVE_CACHE to remove the sheet cache. Both steps run whether or not XML parts were
        /// found.
        /// </summary>
        private static void DeleteCachesheet()
        {
            Excel._Application excelApp = Globals.ExcelApplication.GetApp();

            if (excelApp == null)
            {
                TreeLogViewModel.Current.AddMessage("3. Delete =FDS Cache could not fetch Excel._Application");
                return;
            }

            var parts = excelApp.ActiveWorkbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache");
            // The count is taken before deleting, so the messages below report how many parts were
            // found.
            int i = parts.Count;

            foreach (Microsoft.Office.Core.CustomXMLPart part in parts)
            {
                part.Delete();
            }

            if (i >= 1)
            {
                TreeLogViewModel.Current.AddMessage("Deleted: XML Cache");
                if (i > 1)
                {
                    TreeLogViewModel.Current.AddMessage("Warning: Unexpected number of XML caches: " + i);
                }
            }

            // Application.Run returns an object. The as bool? cast turns any result that is not a
            // bool into null, which is logged as no return value. An error raised by Run itself
            // reaches the catch in Run.
            bool? returnValue = excelApp.Run("FDS_REMOVE_CACHE") as bool?;
            if (returnValue != null)
            {
                TreeLogViewModel.Current.AddMessage(returnValue.Value ? "Deleted: Sheet Cache" : "Macro reported failure");
            }
            else
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Macro did not return a value");
            }
        }

        /// <summary>
        /// Predicate for RemoveNamesFromActiveWorkbook. It is an ordinal, case-sensitive substring
        /// test, so "xAUDITx" contains "AUDIT" but "xauditx" does not.
        /// </summary>
        private static bool CheckContains(Excel.Name name, string checkStr)
        {
            return name.Name.Contains(checkStr);
        }

        /// <summary>
        /// Needs an open workbook and the user's go-ahead from Shared.ContinueHelpAction. It clears
        /// data validation on every sheet except the cache sheet, then removes the names that
        /// CheckContains matches against Constants.AuditLinkNames.
        /// </summary>
        private static void RemoveLegacyAuditing()
        {
            if (!Globals.ExcelApplication.HasActiveWorkbook)
            {
                CustomDialog.ShowError("BelreVo Office features require files to be open in order to function properly. Please open any relevant files and try again.");
                TreeLogViewModel.Current.AddMessage("Unable to get active workbook. Please make sure a workbook is open");
                return;
            }

            if (!Shared.ContinueHelpAction()) { return; }

            Excel.Application excelApplication = Globals.ExcelApplication.GetApp();

            // The current mode is saved before switching to manual, so the finally block can
            // restore exactly what the user had.
            Excel.XlCalculation xlCalculation = excelApplication.Calculation;
            excelApplication.Calculation = Excel.XlCalculation.xlCalculationManual;

            try
            {
                excelApplication.StatusBar = "Workbook cleanup: Clearing out legacy audit info from cells and deleting audit names...";

                // The cache sheet is left out by an exact, case-sensitive name comparison. The
                // array is built once, before any validation is cleared.
                var worksheets =
                    excelApplication.ActiveWorkbook
                        .Worksheets
                        .Cast<Excel.Worksheet>()
                        .Where(worksheet => worksheet.Name != "__FDSCACHE__")
                        .ToArray();

                // Returns the number of validation objects removed. The string argument is handed
                // on unchanged.
                int num = Globals.ExcelApplication.ClearValidation(worksheets, "DontRemoveTheErrorMessage");

                TreeLogViewModel.Current.AddMessage($"Deleted {num} validation objects");

                int num2 = Globals.ExcelApplication.RemoveNamesFromActiveWorkbook(Constants.AuditLinkNames, CheckContains);

                TreeLogViewModel.Current.AddMessage($"Removal of {num2} audit links completed");
            }
            finally
            {
                // Runs even if clearing or name removal throws, so the status text and calculation
                // mode are always reset.
                excelApplication.StatusBar = false;
                excelApplication.Calculation = xlCalculation;
            }
        }

        /// <summary>
        /// Prefix predicate for third-party names. string.StartsWith(string) uses a culture-aware
        /// comparison that is case-sensitive.
        /// </summary>
        private static bool CheckStartsWith(Excel.Name name, string checkStr)
        {
            return name.Name.StartsWith(checkStr);
        }

        /// <summary>
        /// After the open-workbook check and the user's confirmation, it removes every name that
        /// CheckStartsWith matches against Constants.ThirdPartyAddinNamePrefixes. Calculation stays
        /// manual only while this runs.
        /// </summary>
        private static void DeleteThirdPartyNames()
        {
            if (!Globals.ExcelApplication.HasActiveWorkbook)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            if (!Shared.ContinueHelpAction()) { return; }

            Excel.Application excelApplication = Globals.ExcelApplication.GetApp();

            Excel.XlCalculation xlCalculation = excelApplication.Calculation;
            excelApplication.Calculation = Excel.XlCalculation.xlCalculationManual;

            try
            {
                // The returned count is the only figure logged. The names themselves are not
                // listed.
                int num = Globals.ExcelApplication.RemoveNamesFromActiveWorkbook(Constants.ThirdPartyAddinNamePrefixes, CheckStartsWith);

                TreeLogViewModel.Current.AddMessage($"Deleted {num} Third-party Add-in named ranges from the active workbook");
            }
            finally
            {
                excelApplication.Calculation = xlCalculation;
            }
        }

        /// <summary>
        /// For each user worksheet it records the merged areas, pastes the sheet's formats back
        /// onto itself, writes validation input messages into cells as values, and then re-merges
        /// the recorded areas. Merges are read first so that they can be put back after the paste
        /// and the value writes.
        /// </summary>
        private static void FixCorruptActiveFields()
        {
            if (!Globals.ExcelApplication.HasActiveWorkbook)
            {
                TreeLogViewModel.Current.AddMessage("FixCorruptActiveFields could not acquire an activeworkbook from ExcelApplication");
                return;
            }

            var activeWorkbook = Globals.ExcelApplication.ActiveWorkbook;
            var app = Globals.ExcelApplication.GetApp();

            // Alerts are turned off so Excel's prompts during paste and merge do not stop the
            // loop. The earlier value is restored in finally, even when an exception is thrown.
            bool prevDisplayAlerts = app.DisplayAlerts;
            app.DisplayAlerts = false;

            try
            {

            foreach (var sheet in activeWorkbook.Worksheets)
            {
                if (!(sheet is Excel.Worksheet worksheet)) { continue; }
                if (!Shared.IsUserWorkheet(worksheet)) { continue; }

                var toMerge = FindMergedCells(worksheet);

                // Select in CopyFormat works only on the active sheet, so each sheet is activated
                // before its formats are copied.
                worksheet.Activate();

                CopyFormat(worksheet);

                CopyContents(worksheet);

                if (toMerge.Count != 0)
                {
                    foreach (var pair in toMerge)
                    {
                        // Range[start, end] rebuilds the full area from its two corners, for
                        // example "$B$2" to "$C$3". Alerts are off here, so Excel's merge prompts
                        // do not halt the loop.
                        worksheet.Range[pair.Key, pair.Value].Merge();
                    }
                }
            }

            }
            finally
            {
                app.DisplayAlerts = prevDisplayAlerts;
            }
            // Logged only when no exception escaped the loop. A throw skips this line and, after
            // the finally block, reaches the caller's catch.
            TreeLogViewModel.Current.AddMessage("ActiveFields successfully restored");
        }

        /// <summary>
        /// Visits every cell of UsedRange, so the cost grows with the used area. For B2:C3 merged,
        /// all four cells report MergeCells. The first one seen adds "$B$2" to "$C$3", and the
        /// other three find the key already present.
        /// </summary>
        private static Dictionary<string, string> FindMergedCells(Excel.Worksheet worksheet)
        {
            var toMerge = new Dictionary<string, string>();

            foreach (Excel.Range cell in worksheet.UsedRange)
            {
                if (cell.MergeCells)
                {
                    if (cell.MergeArea is Excel.Range mergeArea)
                    {
                        string startAddress = mergeArea.Cells[1, 1].Address; // top left most cell of range
                        string endAddress = mergeArea.Cells[mergeArea.Rows.Count, mergeArea.Columns.Count].Address;  // bottom right most cell of range

                        //Merged cells will always specify a start/end address in pairs. Further, when iterating cell by cell in the loop we want to merge, the start cell will always be seen first.

                        if (!toMerge.ContainsKey(startAddress))
                        {
                            // Keying by the top-left address means each merged area is stored
                            // once, however many of its cells are visited.
                            toMerge.Add(startAddress, endAddress);
                        }
                    }
                }
            }

            return toMerge;
        }

        /// <summary>
        /// Selects all cells, copies them, and pastes only formats back onto the same cells of the
        /// active sheet.
        /// </summary>
        private static void CopyFormat(Excel.Worksheet worksheet)
        {
            // Copy Format
            worksheet.Cells.Select();
            ((Excel.Range)Globals.ExcelApplication.Selection).Copy();
            worksheet.Cells.Select();
            ((Excel.Range)Globals.ExcelApplication.Selection).PasteSpecial(Excel.XlPasteType.xlPasteFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone);
            // Clears the system clipboard after the paste, which also removes anything the user
            // had copied before.
            Clipboard.Clear();
        }

        /// <summary>
        /// Finds the cells with data validation. For each one without a formula whose input message
        /// is not empty, the message is written as the cell's value. For example, a constant cell
        /// in A1 with input message "x" becomes "x", while a formula cell is left as it is.
        /// </summary>
        private static void CopyContents(Excel.Worksheet worksheet)
        {
            Excel.Range validationRule;

            try
            {
                // SpecialCells throws when no cell matches, so a sheet without validation returns
                // here untouched.
                validationRule = worksheet.UsedRange.SpecialCells(Excel.XlCellType.xlCellTypeAllValidation);
            }
            catch
            {
                return;
            }

            // Validated cells can lie in several separate blocks, so each area is walked cell by
            // cell.
            foreach (Excel.Range area in validationRule.Areas)
            {
                foreach (Excel.Range cell in area)
                {
                    try
                    {
                        // Each item here is a single cell, so HasFormula is a plain bool. Any
                        // error on one cell is swallowed and the loop moves on to the next.
                        if (!(bool)cell.HasFormula)
                        {
                            if (cell.Validation is Excel.Validation validation && !validation.InputMessage.Equals(""))
                            {
                                cell.Value2 = validation.InputMessage;
                            }
                        }
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Deletes every workbook name except "_xlfn.IFERROR". It walks from Count down to 1
        /// because each delete moves later names to lower indexes. For example, 5 names with that
        /// one among them leave 1, and the log reads "Deleted 4 ranges (1 named ranges could not be
        /// deleted)".
        /// </summary>
        private static void DeleteNamedRanges()
        {
            Excel.Workbook workbook = Globals.ExcelApplication.ActiveWorkbook;

            if (workbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: could not acquire active workbook");
                return;
            }

            if (!Shared.ContinueHelpAction()) { return; }

            Excel.Application excelApplication = Globals.ExcelApplication.GetApp();

            Excel.XlCalculation xlCalculation = excelApplication.Calculation;
            excelApplication.Calculation = Excel.XlCalculation.xlCalculationManual;

            try
            {
                // The starting count is kept so that the number deleted can be worked out as count
                // minus what remains.
                int count = workbook.Names.Count;

                for (int i = count; i > 0; i--)
                {
                    var name = workbook.Names.Item(i);

                    //_xlfn.IFERROR is marked as a hidden name and cannot be removed.
                    if (name.Name != "_xlfn.IFERROR")
                    {
                        name.Delete();
                    }
                }

                // Names still present after the loop, such as the skipped one, are reported as not
                // deleted.
                int remainingNames = workbook.Names.Count;
                string createMessage = String.Format("Deleted {0} ranges", count - remainingNames);

                if (remainingNames != 0)
                {
                    createMessage += String.Format(" ({0} named ranges could not be deleted)", remainingNames);
                }

                TreeLogViewModel.Current.AddMessage(createMessage);
            }
            finally
            {
                excelApplication.Calculation = xlCalculation;
            }
        }

        /// <summary>
        /// Check to see if the name passed in either matches a FDS formula exactly or is of the form XXXX!FDSFUNC where XXXX is an existing worksheet and
        /// FDSFUNC is one of the fds formulas passed in.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="formulaStr"></param>
        /// <returns></returns>
        private static bool CheckForNameConflictingWithFormula(Excel.Name name, string formulaStr)
        {
            // Simple case where the name exactly matches a FDS formula.
            if (name.Name.Equals(formulaStr, StringComparison.OrdinalIgnoreCase)) { return true; }

            // Check if this has a preceding matching a worksheet name (case in U.S equals). Really a trivial check as we are already checking for !FDSFUNC though its possible that
            // someone hand crafted a formula that looks like that but does not go to an actual FDS Formula.
            if (name.Name.EndsWith(string.Concat("!", formulaStr), StringComparison.OrdinalIgnoreCase))
            {
                // Reached only for names ending in "!" plus the formula text, and the sheet check
                // below runs just for those. The variable holds the active workbook.
                var app = Globals.ExcelApplication.ActiveWorkbook;

                // Names may carry a sheet prefix with or without quotes. With formula text "FUNC"
                // and a sheet "My Data", "'My Data'!FUNC" matches through the quoted form, while
                // "Other!FUNC" with no sheet named Other returns false.
                bool nameMatches = app.Worksheets.Cast<Excel.Worksheet>().Any
                    (
                        ws => name.Name.Equals(ws.Name + "!" + formulaStr, StringComparison.OrdinalIgnoreCase) ||
                              name.Name.Equals("'" + ws.Name + "'!" + formulaStr, StringComparison.OrdinalIgnoreCase)
                    );

                return nameMatches;
            }

            return false;
        }

        /// <summary>
        /// Removes names that clash with any entry of Constants.AllFdsFormulas, then re-enters
        /// those formulas on every sheet except the cache sheet. If no name is removed it stops
        /// early and no formula is re-entered.
        /// </summary>
        private static void ResolveRefErrorCausedByFdsName()
        {
            if (!Globals.ExcelApplication.HasActiveWorkbook)
            {
                CustomDialog.ShowError("BelreVo Office features require files to be open in order to function properly. Please open any relevant files and try again.");
                TreeLogViewModel.Current.AddMessage("Unable to get active workbook. Please make sure a workbook is open");
                return;
            }
            if (!Shared.ContinueHelpAction()) { return; }

            // Set before the try, so the finally below still clears it when the method returns
            // early.
            Globals.ExcelApplication.GetApp().StatusBar = "Removing Names conflicting with FDS formulas from the Names Collection...";

            bool prevValue = Globals.ExcelApplication.GetApp().DisplayAlerts;
            Globals.ExcelApplication.GetApp().DisplayAlerts = false;

            try
            {
                int num;
                bool wasProtected = false;

                num = Globals.ExcelApplication.RemoveNamesFromActiveWorkbook(Constants.AllFdsFormulas, CheckForNameConflictingWithFormula);
                // This early return still runs the finally, so alerts and the status bar are
                // restored.
                if (num == 0)
                {
                    TreeLogViewModel.Current.AddMessage("No FDS names found in the names collection.");
                    return;
                }
                TreeLogViewModel.Current.AddMessage(String.Format("- Deleted {0} FDS names.", num));

                var worksheets =
                    Globals.ExcelApplication.ActiveWorkbook.Worksheets.Cast<Excel.Worksheet>()
                           .Where(worksheet => worksheet.Name != "__FDSCACHE__")
                           .ToArray();


                Globals.ExcelApplication.GetApp().StatusBar = "Repairing =FDS formulas in the active workbook.";
                // The static ReenterFormulas reports through the ref flag whether any protected
                // sheet could not be processed.
                ExcelApplication.ReenterFormulas(worksheets, Constants.AllFdsFormulas, ref wasProtected);

                Globals.ExcelApplication.GetApp().StatusBar = false;

                // When that flag is set, the message is shown and logged, and the success line is
                // skipped.
                if (wasProtected)
                {
                    CustomDialog.ShowMessage("Workbook Cleanup - This workbook has protected worksheets that could not be processed to resolve #REF errors.\n" +
                        "Try saving and re-opening the workbook if any #NAME errors exist.");
                    TreeLogViewModel.Current.AddMessage("Workbook Cleanup - This workbook has protected worksheets that could not be processed to resolve #REF errors.\n" +
                        "Try saving and re-opening the workbook if any #NAME errors exist.");
                    return;
                }

                TreeLogViewModel.Current.AddMessage("- Repaired FDS function definitions.");
            }
            finally
            {
                // GetApp is called again for each setting. Only the saved DisplayAlerts value and
                // a cleared status bar are put back.
                Globals.ExcelApplication.GetApp().StatusBar = false;
                Globals.ExcelApplication.GetApp().DisplayAlerts = prevValue;
            }
        }

        /// <summary>
        /// Collects the names whose definitions are in error, tries to delete each one, and counts
        /// again afterwards. For example, 6 found and 2 still present give "Deleted 4 named ranges"
        /// plus a note about the 2.
        /// </summary>
        private static void DeleteNamesWithError()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            if (!Shared.ContinueHelpAction()) { return; }

            Excel.Application excelApplication = Globals.ExcelApplication.GetApp();

            Excel.XlCalculation xlCalculation = excelApplication.Calculation;
            excelApplication.Calculation = Excel.XlCalculation.xlCalculationManual;

            bool displayAlert = excelApplication.DisplayAlerts;
            excelApplication.DisplayAlerts = false;

            try
            {
                excelApplication.StatusBar = "Searching for named ranges with errors...";

                // The list is taken once before any deletion, so deleting one name does not change
                // which names are tried.
                List<Excel.Name> cachedErrorNames = Shared.GetNamesWithError(Globals.ExcelApplication.ActiveWorkbook);

                excelApplication.StatusBar = "Deleting named ranges with errors...";

                int count = cachedErrorNames.Count;

                // Each delete has its own try, so a name that cannot be removed does not stop the
                // rest.
                foreach (Excel.Name name in cachedErrorNames)
                {
                    try
                    {
                        name.Delete();
                    }
                    catch
                    {
                    }
                }

                // A second scan gives the true number left. That makes the reported deletions
                // count minus remaining, rather than the number of delete calls that did not
                // throw.
                int remainingErrorNames = Shared.GetNamesWithError(Globals.ExcelApplication.ActiveWorkbook).Count;
                int deletedErrorNames = count - remainingErrorNames;

                string createMessage = String.Format("Deleted {0} named ranges", deletedErrorNames);

                if (remainingErrorNames != 0)
                {
                    createMessage += String.Format(" ({0} named ranges could not be deleted because they contain invalid characters)", remainingErrorNames);
                }

                TreeLogViewModel.Current.AddMessage(createMessage);
            }
            finally
            {
                excelApplication.DisplayAlerts = displayAlert;
                excelApplication.StatusBar = false;
                excelApplication.Calculation = xlCalculation;
            }
        }

        /// <summary>
        /// Opens the search-order dialog modally. Nothing is logged, and any change is made inside
        /// the dialog.
        /// </summary>
        private static void SetSearchOrder()
        {
            SetSearchOrderControl setSearchOrderDialog = new SetSearchOrderControl();
            setSearchOrderDialog.ShowDialog();
        }

        /// <summary>
        /// Finds the restore sheet by name, makes it visible and activates it before the checks, so
        /// the user can see it while answering the prompts. The empty check runs before the
        /// corruption check.
        /// </summary>
        private static void ShowActiveFieldRestoreSheet()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            if (!TryGetActiveFieldRestoreSheet(out Excel.Worksheet restoreSheet))
            {
                TreeLogViewModel.Current.AddMessage("No ActiveField restore sheet found in file.");
                return;
            }
            
            if (restoreSheet.Visible != Excel.XlSheetVisibility.xlSheetVisible)
            {
                restoreSheet.Visible = Excel.XlSheetVisibility.xlSheetVisible;
            }
            restoreSheet.Activate();

            // An empty sheet ends the action whatever the user answers. AFRestoreSheetIsEmpty has
            // already logged or deleted.
            if (AFRestoreSheetIsEmpty(restoreSheet))
            {
                return;
            }

            // A true result also ends the action, so the visibility message below is never logged
            // twice.
            if (AFRestoreSheetIsCorrupted(restoreSheet))
            {
                return;
            }

            TreeLogViewModel.Current.AddMessage("ActiveField restore sheet is now visible.");
        }

        /// <summary>
        /// Only row 1 is examined. Its Value is an array with one entry per column, and the first
        /// non-null entry makes the row count as not blank. A sheet with data only from row 2 down
        /// therefore counts as blank.
        /// </summary>
        private static bool IsFirstRowBlank(Excel.Worksheet worksheet)
        {
            var row = worksheet.Range["A1", "A1"].EntireRow.Value;
            foreach (var _ in row)
            {
                if (_ != null)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Deletes the sheet with alerts off, so Excel's confirmation prompt does not appear.
        /// Errors are logged rather than thrown, and the earlier alert setting is always put back.
        /// </summary>
        private static void DeleteAFRestoreSheet(Excel.Worksheet restoreSheet)
        {
            bool prevDisplayAlertsValue = Globals.ExcelApplication.DisplayAlerts;
            try
            {
                // Alerts are switched off only when they were on. The finally block writes back
                // the saved value either way.
                if (prevDisplayAlertsValue)
                {
                    Globals.ExcelApplication.DisplayAlerts = false;
                }
                restoreSheet.Delete();
                TreeLogViewModel.Current.AddMessage("ActiveField restore sheet has been deleted.");
            }
            catch (Exception ex)
            {
                TreeLogViewModel.Current.AddMessage("Unable to delete ActiveField restore sheet. " + ex.Message);
            }
            finally
            {
                Globals.ExcelApplication.DisplayAlerts = prevDisplayAlertsValue;
            }
        }

        /// <summary>
        /// Returns true for a blank first row whether the user deletes the sheet or keeps it.
        /// Declining logs that the sheet is now visible.
        /// </summary>
        private static bool AFRestoreSheetIsEmpty(Excel.Worksheet restoreSheet)
        {
            bool sheetIsEmpty = IsFirstRowBlank(restoreSheet);
            if (sheetIsEmpty)
            {
                var result = CustomWinformDialog.ShowDialog("BelreVo", "The ActiveField restore sheet is empty. Would you like to delete it?", Microsoft.VisualBasic.MsgBoxStyle.YesNo, Microsoft.VisualBasic.MsgBoxStyle.Information, 0u, 1u, false, false, true, IntPtr.Zero, false);
                {
                    if (result == Microsoft.VisualBasic.MsgBoxResult.Yes)
                    {
                        DeleteAFRestoreSheet(restoreSheet);
                        return sheetIsEmpty;
                    }
                }
                TreeLogViewModel.Current.AddMessage("ActiveField restore sheet is now visible.");
            }
            // False means row 1 has data, and the caller goes on to the corruption check.
            return sheetIsEmpty;
        }

        private static bool AFRestoreSheetIsCorrupted(Excel.Worksheet restoreSheet)
        {
            // Only a WrapText value of false on A1 counts as corruption. Any other value leaves
            // the sheet treated as sound.
            bool sheetIsCorrupted = restoreSheet.Range["A1"].Cells.WrapText == false;
            if (sheetIsCorrupted)
            {
                var result = CustomWinformDialog.ShowDialog("BelreVo", "It appears the ActiveField restore sheet is corrupted. Would you like to delete it and run Fix Corrupted ActiveFields?", Microsoft.VisualBasic.MsgBoxStyle.YesNo, Microsoft.VisualBasic.MsgBoxStyle.Information, 0u, 1u, false, false, true, IntPtr.Zero, false);
                // A yes answer runs FixCorruptActiveFields on the whole workbook first, then
                // deletes this sheet. If the fix throws, the deletion is skipped and the sheet is
                // kept.
                if (result == Microsoft.VisualBasic.MsgBoxResult.Yes)
                {
                    try
                    {
                        FixCorruptActiveFields();
                        DeleteAFRestoreSheet(restoreSheet);
                        TreeLogViewModel.Current.AddMessage("Deleted corrupted ActiveField restore sheet and fixed corrupted ActiveFields.");
                        sheetIsCorrupted = true; // this sheet no longer exists so it can't be visible!
                    }
                    catch (Exception ex)
                    {
                        TreeLogViewModel.Current.AddMessage("Unable to fix corrupted ActiveFields. The ActiveField restore sheet was not deleted. " + ex.Message);
                    }
                }
                else
                {
                    TreeLogViewModel.Current.AddMessage("ActiveField restore sheet is now visible.");
                }
            }
            // True whenever the corruption test matched, whatever the user chose, so the caller
            // returns without its own message.
            return sheetIsCorrupted;
        }

        /// <summary>
        /// Returns the first worksheet whose name equals "__APW_ACTIVE_FIELD_RESTORE__" exactly,
        /// case included. restoreSheet is null when the result is false.
        /// </summary>
        private static bool TryGetActiveFieldRestoreSheet(out Excel.Worksheet restoreSheet)
        {
            restoreSheet = null;
            foreach (var currSheetObject in Globals.ExcelApplication.ActiveWorkbook.Worksheets)
            {
                Excel.Worksheet currSheet = currSheetObject as Excel.Worksheet;  // better to use 'as' operator than bare cast in case cast fails
                if (currSheet == null) continue;

                if (currSheet.Name == "__APW_ACTIVE_FIELD_RESTORE__")
                {
                    restoreSheet = currSheet;
                    return true;
                }
            }
            return false;
        }
    }
}
