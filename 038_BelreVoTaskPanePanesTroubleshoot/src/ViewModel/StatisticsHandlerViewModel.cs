/*
 * Computes diagnostics about the active Excel workbook and writes each result into
 * TreeLogViewModel.Current, either as a message or as a measurement. Run is the entry point. It
 * maps one statistic label to one private routine and logs a sidebar event before running it. Any
 * exception becomes a log line instead of propagating. The routines that walk worksheets skip any
 * sheet that Shared.IsUserWorkheet rejects, write one row per sheet and then a total row. Formula
 * counts come from StatisticsFindViewModel. Cache detection looks at a named sheet and at custom
 * XML parts.
 */
using System;
using System.IO;
using System.Linq;
using BelreVo.TaskPane.Lib;
using static BelreVo.TaskPane.Lib.Excel.FdsXlInterface;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    /// <summary>
    /// Holds no state: every member is static, and each call reads the active workbook again, so
    /// statistics can run one after another in any order.
    /// </summary>
    public class StatisticsHandlerViewModel
    {
        /// <summary>
        /// statisticId must match a case label exactly, including case and any leading '='. Any
        /// other text adds only an "unrunnable action" message and runs nothing.
        /// </summary>
        public static void Run(string statisticId)
        {
            try {
                switch (statisticId) {
                    case "=FDS Cache Type":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.CacheType");
                        GetCacheVersion();
                        break;
                    case "Number of FDS Codes":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.FDSCodesCount");
                        CountFdsFormulas();
                        break;
                    case "Number of FDSLIVE Codes":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.FDSLIVECodesCount");
                        CountFdsLiveFormulas();
                        break;
                    case "Workbook Size":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.WorkbookSize");
                        GetWorkbookSize();
                        break;
                    case "Number of Named Ranges":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.NamedRangesCount");
                        CountNames();
                        break;
                    case "Number of =FDS Audit Named Ranges":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.AuditNamesCount");
                        CountAuditNames();
                        break;
                    case "Number of Used Cells":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.UsedCellCount");
                        CountUsedCells();
                        break;
                    case "XLL Version":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.XllVersion");
                        GetXllVersion();
                        break;
                    case "Number of Conditional Formatting Rules":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.CountConditionalFormatRules");
                        CountConditionalFormattingRules();
                        break;
                    case "Number of Volatile Codes":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.CountVolatileCodes");
                        CountVolatileCodes();
                        break;
                    case "Number of Third-party Add-in Named Ranges":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.CountThirdPartyNames");
                        CountThirdPartyNames();
                        break;
                    case "Number of Named Ranges with Errors":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.CountNamesWithError");
                        CountNamesWithError();
                        break;
                    case "Direction of =FDS search order":
                        TPLogger.LogSidebarEvent("HelpTabStatistics.GetSearchOrder");
                        GetSearchOrder();
                        break;
                    default:
                        // An unknown label does not log a sidebar event; only the matched cases
                        // call TPLogger.
                        TreeLogViewModel.Current.AddMessage("Statistic.Run, encountered unrunnable action: " + statisticId);
                        break;
                }
            }
            catch (Exception e)
            {
                // On exception, catch and add a line, move on to the next requested statistic if there is one
                TreeLogViewModel.Current.AddMessage("Statistic.Run, encountered exception in " + statisticId + " " + e.Message);
            }

        }

        /// <summary>
        /// For each user worksheet, counts the FormatConditions of its UsedRange and reports that
        /// count, then the sum. Example: sheets with 2 and 3 rules give rows of 2 and 3 and a total
        /// of 5.
        /// </summary>
        private static void CountConditionalFormattingRules()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            int sum = 0;
            foreach (Worksheet worksheet in Globals.ExcelApplication.ActiveWorkbook.Worksheets)
            {
                // Do not count protected sheets
                if (!Shared.IsUserWorkheet(worksheet))
                    continue;

                int count = worksheet.UsedRange.FormatConditions.Count;

                TreeLogViewModel.Current.AddMeasurement(null, worksheet.Name, count, Constants.MeasureUnits.None, false);
                sum += count;
            }

            // The per-sheet rows pass false as the last argument and this closing total passes
            // true, the same pattern the other per-sheet routines follow.
            TreeLogViewModel.Current.AddMeasurement(null, "Total CF Rules", sum, Constants.MeasureUnits.None, true);
        }

        /// <summary>
        /// Counts the workbook's names whose text starts with "IQ_" using the default,
        /// case-sensitive comparison. It writes only one total row and no per-sheet breakdown.
        /// </summary>
        private static void CountThirdPartyNames()
        {
            Workbook activeWorkbook = Globals.ExcelApplication.ActiveWorkbook;
            if (activeWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            // Produces no output when Shared.ContinueHelpAction returns false. The workbook check
            // above runs first, so a missing workbook is still reported.
            if (!Shared.ContinueHelpAction())
                return;

            int thirdPartyNamesCount = 0;
            // Names is a 1-based COM collection, so the loop runs from 1 to Count inclusive. Count
            // is read again on every pass.
            for (int i = 1; i <= activeWorkbook.Names.Count; i++)
            {
                if (activeWorkbook.Names.Item(i).Name.StartsWith("IQ_"))
                    thirdPartyNamesCount++;
            }

            TreeLogViewModel.Current.AddMeasurement(null, "Total Count: ", thirdPartyNamesCount, Constants.MeasureUnits.Names, false);
        }

        private static void CountNamesWithError()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Could not open the active workbook");
                return;
            }

            if (!Shared.ContinueHelpAction())
                return;

            // The status text stays visible while Shared.GetNamesWithError scans the workbook.
            // Assigning false afterwards returns the status bar to Excel's default text.
            Globals.ExcelApplication.GetApp().StatusBar = "Searching for named ranges with errors...";

            var namesWithError = Shared.GetNamesWithError(Globals.ExcelApplication.ActiveWorkbook);
            Globals.ExcelApplication.GetApp().StatusBar = false;
            
            TreeLogViewModel.Current.AddMeasurement(null, "Total Count", namesWithError.Count, Constants.MeasureUnits.Names, false);
        }

        private static void GetXllVersion()
        {
            // Needs no workbook. When XllInfo.IsLeo is true, the fixed label "=FDS 2.0" is
            // reported instead of XllInfo.Version.
            TreeLogViewModel.Current.AddMeasurement(null, "XLL Version", XllInfo.IsLeo ? "=FDS 2.0" : XllInfo.Version, Constants.MeasureUnits.String, true);
        }

        private static void GetWorkbookSize()
        {
            // With no active workbook this returns without any message, unlike the other routines,
            // which log an error.
            if (Globals.ExcelApplication.ActiveWorkbook == null) return;

            try
            {
                // Length is in bytes, and dividing by 1048576.0 (1024 * 1024) gives megabytes as a
                // double. Example: 3,145,728 bytes gives 3.0. The size is that of the file on
                // disk, and Length throws when no file exists at FullName, which sends control to
                // the catch below.
                double fileSize = new FileInfo(Globals.ExcelApplication.ActiveWorkbook.FullName).Length / 1048576.0;
                string test = string.Format("{0:0.00}", fileSize);

                // The rounded text appears only in the message. The measurement keeps the
                // unrounded double, which TreeLogToHTMLViewModel formats again as "{0:0.00} MB"
                // when exporting.
                TreeLogViewModel.Current.AddMeasurement(@"Workbook size is: " + test + @" MB", @"Workbook Size", fileSize, Constants.MeasureUnits.MBs, false);
            }
            catch
            {
                // Every failure while reading the size ends here, not only a missing file.
                // FullName is read again to name the file.
                TreeLogViewModel.Current.AddMessage(@"ERROR: File could not be opened " + Globals.ExcelApplication.ActiveWorkbook.FullName);
            }
        }

        /// <summary>
        /// Reports which cache forms the active workbook holds: a sheet named __FDSCACHE__, custom
        /// XML parts in the urn:fdsformulacache namespace, both, or neither. When both exist, two
        /// rows are written: the XML result first, then the sheet's version.
        /// </summary>
        private static void GetCacheVersion()
        {

            if (!Globals.ExcelApplication.HasActiveWorkbook) {
                TreeLogViewModel.Current.AddMessage("ERROR: No active workbook");
                return;
            }

            Workbook activeWorkbook = Globals.ExcelApplication.ActiveWorkbook;

            // PART 1: If the cachesheet is found, attempt to determine the version from the version string.
            _Worksheet cacheSheet = ReturnCacheSheetFromWorkbook(activeWorkbook);

            // PART 2: Check for XML cache custom document parts. Report if found, even if the cachesheet is also found
            int count = activeWorkbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache").Count;

            // If neither cache is found, report 
            if (cacheSheet == null && count < 1) {
                // Reached only when there is no cache sheet and no XML part. "None" is written as
                // a plain message, not as a measurement.
                TreeLogViewModel.Current.AddMessage("Cache version: None");
                return;
            }

            //Add message to TreeLog
            if (count == 1) {
                TreeLogViewModel.Current.AddMeasurement(null, "Cache version", "XML Cache", Constants.MeasureUnits.String, true);

            }else if(count > 1) {
                // Two or more parts in the namespace are flagged as multiple rather than counted.
                // Example: 3 parts give "XML Cache *multiple*".
                TreeLogViewModel.Current.AddMeasurement(null, "Cache version", "XML Cache *multiple*", Constants.MeasureUnits.String, true);
            }

            // If there is no cachesheet there will be no version to report and the function can return. 
            if (cacheSheet == null)
                return;

            // If the cachesheet is present, return the version from the version string:
            string version = cacheSheet.Range["B1"].Value2 as string;
            // Value2 is cast with 'as', so a B1 that is empty or numeric yields null and is
            // reported as having no version string.
            if (version == null) {
                TreeLogViewModel.Current.AddMessage("ERROR: Cachesheet has no version string");
                return;
            }

            // Turns the raw B1 text into a label. A null result means none of the known type
            // markers matched, and the raw text is then echoed in the error.
            string sheetVersion = GetSheetVersionFromVersionString(version);
            if (sheetVersion != null) {
                TreeLogViewModel.Current.AddMeasurement(null, "Cache version", sheetVersion, Constants.MeasureUnits.String, true);
            } else {
                TreeLogViewModel.Current.AddMessage($"ERROR: Found unexpected version {version}");
            }
        }

        /// <summary>
        /// Tests each entry of Constants.CacheSheetTypes for occurrence in vString,
        /// case-sensitively. Only the entries "binary" and "XML" set a result ("Legacy Cache" and
        /// "Sheet Cache"); matches on other entries change nothing. The loop never stops early, so
        /// if both occur, the one listed later in CacheSheetTypes wins. vString must not be null
        /// because IndexOf would throw; GetCacheVersion checks for null before calling.
        /// </summary>
        public static string GetSheetVersionFromVersionString(string vString)
        {
            string[] sheetVersions = Constants.CacheSheetTypes;

            string version = null;
            foreach (string v in sheetVersions) {
                if (vString.IndexOf(v) != -1) {
                    if (v == "binary") {
                        version = "Legacy Cache";
                    } else if (v.Equals("XML")) {
                        version = "Sheet Cache";
                    }
                }
            }
            return version;
        }

        /// <summary>
        /// Walks the 1-based Sheets collection and returns the worksheet whose name equals
        /// __FDSCACHE__ exactly (case-sensitive), or null if there is none. Chart sheets fail the
        /// 'as Worksheet' cast and are skipped. The parameter is _Workbook, so GetCacheVersion can
        /// pass its Workbook directly.
        /// </summary>
        public static _Worksheet ReturnCacheSheetFromWorkbook(_Workbook workbook)
        {
            Sheets sheets = workbook.Sheets;
            _Worksheet cacheSheet = null;

            for (int i = 1; i <= sheets.Count; i++)
            {
                _Worksheet workSheet = sheets[i] as Worksheet;
                if (workSheet != null && workSheet.Name.Equals("__FDSCACHE__")) {
                    cacheSheet = workSheet;
                }
            }

            return cacheSheet;
        }

        /// <summary>
        /// For each user worksheet, reports the FDS cells minus the FDSLIVE cells on the same
        /// sheet, then the total. The code treats each array element as one sheet's matches, and
        /// Range.Count as that sheet's cell count.
        /// </summary>
        private static void CountFdsFormulas()
        {
            if (Globals.ExcelApplication.GetApp() == null || Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: could not acquire active workbook");
                return;
            }

            var finder = new StatisticsFindViewModel();
            var fdsFormulaCollection = finder.FindFdsFormulas();
            var fdsLiveFormulaCollection = finder.FindFdsLiveFormulas();

            var totalCount = 0;

            for (int i = 0; i < fdsFormulaCollection.Count(); i++)
            {
                // Do not count protected worksheets
                var worksheet = fdsFormulaCollection[i]?.Worksheet;

                if (worksheet == null || !Shared.IsUserWorkheet(worksheet))
                    continue;

                // Subtract FDSLIVE formulas from FDS formulas, with a worksheet match
                var fdsLiveFormulas = fdsLiveFormulaCollection.Where(item => item != null && item.Worksheet.Name.Equals(worksheet.Name, StringComparison.InvariantCultureIgnoreCase)).SingleOrDefault();
                // Sheet names are matched ignoring case. Example: 12 FDS cells and 5 FDSLIVE cells
                // on Sheet1 give 7. If two FDSLIVE entries share a sheet name, SingleOrDefault
                // throws; Run's catch then logs the exception and no total row is written.
                var measurement = fdsFormulaCollection[i].Count - (fdsLiveFormulas != null ? fdsLiveFormulas.Count : 0);

                TreeLogViewModel.Current.AddMeasurement(null, worksheet.Name, measurement, Constants.MeasureUnits.Codes, false);

                totalCount += measurement;
            }

            TreeLogViewModel.Current.AddMeasurement(null, "Total FDS Codes", totalCount, Constants.MeasureUnits.Codes, true);
        }

        /// <summary>
        /// Runs the same per-sheet walk as CountFdsFormulas but over FDSLIVE matches only, with no
        /// subtraction. Each row is the cell count of that sheet's Range.
        /// </summary>
        private static void CountFdsLiveFormulas()
        { 

            if (Globals.ExcelApplication.GetApp() == null || Globals.ExcelApplication.ActiveWorkbook == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: could not acquire active workbook");
                return;
            }

            var finder = new StatisticsFindViewModel();
            Range[] array = finder.FindFdsLiveFormulas();

            // Total count variable is type int to accomodate Statistics_Window column "Value", column type int
            // and to avoid multiple type-castings between double value and int value,
            // may result with problems if workbooks exceed total word-limit of 2147483647
            var totalCount = 0;

            for (int i = 0; i < array.Count(); i++)
            {
                // Do not count protected worksheets
                Worksheet worksheet = array[i]?.Worksheet;
                if (worksheet == null || !Shared.IsUserWorkheet(worksheet))
                    continue;

                var measurement = array[i].Count;

                TreeLogViewModel.Current.AddMeasurement(null, worksheet.Name, measurement, Constants.MeasureUnits.Codes, false);
                totalCount += measurement;
            }

            TreeLogViewModel.Current.AddMeasurement(null, "Total FDSLIVE Codes", totalCount, Constants.MeasureUnits.Codes, true);
        }

        /// <summary>
        /// Reports the names scoped to each user worksheet and their sum. It then reports,
        /// separately, the size of the workbook's Names collection. The two totals are independent
        /// rows and are never added together.
        /// </summary>
        private static void CountNames()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null || Globals.ExcelApplication.ActiveWorkbook.Worksheets == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Unable to access ActiveWorkbook and Worksheets");
                return;
            }

            var totalCount = 0;
                foreach (Worksheet worksheet in Globals.ExcelApplication.ActiveWorkbook.Worksheets)
                {
                // Do not count protected sheets
                if (worksheet == null || !Shared.IsUserWorkheet(worksheet))
                    continue;

                int count = worksheet.Names.Count;
                    string messageText = worksheet.Name;

                    TreeLogViewModel.Current.AddMeasurement(null, messageText, count, Constants.MeasureUnits.Names, false);
                    totalCount += count;
                }

                TreeLogViewModel.Current.AddMeasurement(null, "All Names in Worksheets", totalCount, Constants.MeasureUnits.Names, true);

            // Workbook Names
            int count1 = Globals.ExcelApplication.ActiveWorkbook.Names.Count;
            // This count is read straight from the workbook and is not filtered by
            // Shared.IsUserWorkheet, so names tied to skipped sheets are not excluded here.
            TreeLogViewModel.Current.AddMeasurement(null, "All Names in Workbook", count1, Constants.MeasureUnits.Names, true);
        }

        /// <summary>
        /// Counts names that contain the marker __FDSAUDITLINK__, first per user worksheet with a
        /// sum, then across the workbook's Names collection. Like CountThirdPartyNames, it stops
        /// silently when Shared.ContinueHelpAction returns false.
        /// </summary>
        private static void CountAuditNames()
        {
            Workbook activeWorkbook = Globals.ExcelApplication.ActiveWorkbook;
            if (activeWorkbook == null || activeWorkbook.Worksheets == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Unable to access ActiveWorkbook and Worksheets");
                return;
            }

            if (!Shared.ContinueHelpAction())
                return;

            // Worksheet Names
            int numberAuditNames = 0;
            foreach (Worksheet  worksheet in activeWorkbook.Worksheets)
            {
                // Do not count protected sheets
                if (worksheet == null || !Shared.IsUserWorkheet(worksheet))
                    continue;

                int count = 0;
                foreach (Name name in worksheet.Names)
                {
                    // LastIndexOf > 0 counts a name only when the marker's last occurrence starts
                    // after the first character. A name that begins with the marker and has no
                    // later copy returns 0 and is not counted; a name without the marker returns
                    // -1.
                    if (name.Name.LastIndexOf("__FDSAUDITLINK__") > 0)
                        count = count + 1;
                }

                string messageText = worksheet.Name;

                TreeLogViewModel.Current.AddMeasurement(null, messageText, count, Constants.MeasureUnits.Names, false);
                numberAuditNames = numberAuditNames + count;
            }
            TreeLogViewModel.Current.AddMeasurement(null, "All Audit Names in Worksheets", numberAuditNames, Constants.MeasureUnits.Names, true);

            // Workbook Names
            int numberWorkbookAuditNames = 0;
            // Uses a 1-based loop and the same position test as the sheet loop above, applied to
            // the workbook-level collection.
            for (int i = 1; i <= activeWorkbook.Names.Count; i++)
            {
                if (activeWorkbook.Names.Item(i).Name.LastIndexOf("__FDSAUDITLINK__") > 0)
                    numberWorkbookAuditNames = numberWorkbookAuditNames + 1;
            }
            TreeLogViewModel.Current.AddMeasurement(null, "All Audit Names in Workbook", numberWorkbookAuditNames, Constants.MeasureUnits.Names, true);
        }

        /// <summary>
        /// For each user worksheet, sums the non-empty cells in its UsedRange using
        /// WorksheetFunction.CountA. It returns silently when no workbook is active, but logs a
        /// message when the Application object cannot be obtained.
        /// </summary>
        private static void CountUsedCells()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null || Globals.ExcelApplication.ActiveWorkbook.Worksheets == null)
                return;

            var application = Globals.ExcelApplication.GetApp();
            if (application == null)
            {
                TreeLogViewModel.Current.AddMessage("Could not get instance of Excel Application");
                return;
            }

            // The field is type int to match the type of a column in Statistics_Window
            int numberUsedCells = 0;
            foreach (var worksheetObject in Globals.ExcelApplication.ActiveWorkbook.Worksheets)
            {
                var worksheet = worksheetObject as Worksheet;

                // Do not count protected sheets
                if (worksheet == null || !Shared.IsUserWorkheet(worksheet))
                    continue;

                // CountA returns a double; the cast stores it as an int. An empty sheet's
                // UsedRange is just A1, so that sheet contributes 0.
                int count = (int)application.WorksheetFunction.CountA(worksheet.UsedRange);
                string messageText = worksheet.Name;

                TreeLogViewModel.Current.AddMeasurement(null, messageText, count, Constants.MeasureUnits.Cells, false);
                numberUsedCells = numberUsedCells + count;
            }

            TreeLogViewModel.Current.AddMeasurement(null, "Total Used Cells", numberUsedCells, Constants.MeasureUnits.Cells, true);
        }

        /// <summary>
        /// For each entry in Constants.VolatileFormulas, asks FindAllInActiveWb how many matches
        /// exist and writes one row per entry. There is no per-sheet split and no total row, and
        /// one finder instance is reused for every entry.
        /// </summary>
        private static void CountVolatileCodes()
        {
            if (Globals.ExcelApplication.ActiveWorkbook == null || Globals.ExcelApplication.ActiveWorkbook.Worksheets == null)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Unable to access ActiveWorkbook or Worksheets");
                return;
            }

            var finder = new StatisticsFindViewModel();
            foreach(var volatileFormula in Constants.VolatileFormulas)
            {
                finder.FindAllInActiveWb(volatileFormula, out var count);
                // The label is the text before the first '('. Example: an entry "ABC(" is shown as
                // "ABC", and an entry without '(' is shown whole.
                TreeLogViewModel.Current.AddMeasurement(null, volatileFormula.Split('(')[0], count, Constants.MeasureUnits.Codes, false);
            }
        }

        /// <summary>
        /// Reads the current setting from SetSearchOrderControl.SearchOrder and writes one plain
        /// message; no workbook is needed. Only the two Always values are described as immune to
        /// automatic search-order detection.
        /// </summary>
        private static void GetSearchOrder()
        {
            switch (SetSearchOrderControl.SearchOrder)
            {
                case SidebarSearchOrderSettings.ColumnWise: 
                    TreeLogViewModel.Current.AddMessage("Vertical (default direction)");
                    break;
                case SidebarSearchOrderSettings.RowWise: 
                    TreeLogViewModel.Current.AddMessage("Horizontal (recommended for workbooks with horizontal arrays)");
                    break;
                case SidebarSearchOrderSettings.AlwaysColumnWise:
                    TreeLogViewModel.Current.AddMessage("Always Vertical (will not be overwritten by automatic search order detection logic)");
                    break;
                case SidebarSearchOrderSettings.AlwaysRowWise:
                    TreeLogViewModel.Current.AddMessage("Always Horizontal (will not be overwritten by automatic search order detection logic)");
                    break;
                default:
                    // Any value outside the four listed members, such as an undefined enum value
                    // cast in, ends here as an error message rather than an exception.
                    TreeLogViewModel.Current.AddMessage($"ERROR: Getting Search Order: Invalid SearchOrder type");
                    break;
            }
        }
    }
}
