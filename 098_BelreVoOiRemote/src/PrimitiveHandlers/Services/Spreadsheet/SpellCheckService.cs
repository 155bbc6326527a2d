/*
 * Spell-checks the text in an Excel workbook through the Excel COM object. Misspelled words that
 * have an AutoCorrect entry are replaced in place, and the rest are reported as errors.
 * CheckSpelling first saves and overrides application state: screen updating, calculation mode and
 * spelling options, plus the active printer and each sheet's page-break display when a virtual
 * printer can be selected. It then walks each targeted sheet and restores that state in a finally
 * block. Each Collect method reads one kind of text, runs it through ProcessText and writes the
 * result back only when it differs, all sharing one SpellCheckContext for the run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Office.Interop.Excel;
using Microsoft.Win32;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.OiRemote;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet
{
    /// <summary>
    /// Excel COM-backed implementation of <see cref="ISpellCheckService"/>.
    /// Uses Excel's <c>Application.CheckSpelling</c> to find misspelled words and
    /// applies AutoCorrect replacements across cells, shapes, embedded charts,
    /// comments, headers/footers and chart sheets.
    /// </summary>
    public class SpellCheckService : ISpellCheckService
    {
        /// <summary>
        /// The application that every read, write and spelling check goes through; the constructor
        /// rejects null, so no method below checks it again.
        /// </summary>
        private readonly Application _excelApp;

        /// <summary>Number of characters captured as context around a flagged word.</summary>
        private const int ContextWindowChars = 40;

        /// <summary>
        /// The three virtual printer names are tried in this order by TrySwitchToVirtualPrinter,
        /// and the first one found registered for a port is used.
        /// </summary>
        private const string PrinterXpsWriter = "Microsoft XPS Document Writer";
        private const string PrinterImgWriter = "Microsoft Office Document Image Writer";
        private const string PrinterPdf = "Microsoft Print to PDF";
        /// <summary>
        /// Registry key opened under HKEY_CURRENT_USER; its value names are printer names and its
        /// values hold the port as the second comma-separated field.
        /// </summary>
        private const string PrinterPortsRegKey = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\PrinterPorts";
        /// <summary>
        /// Bounds every regex match and replace in ProcessText; a timeout throws
        /// RegexMatchTimeoutException, which is handled by whichever caller's catch encloses
        /// ProcessText, or ends the run if none does.
        /// </summary>
        private static readonly TimeSpan RegexTimeout = TimeSpan.FromSeconds(1);

        public SpellCheckService(Application excelApp)
        {
            _excelApp = excelApp ?? throw new ArgumentNullException(nameof(excelApp));
        }

        /// <summary>
        /// Spell-check the targeted workbook and apply AutoCorrect corrections.
        /// </summary>
        public SpellCheckResult CheckSpelling(SpellCheckOptions options)
        {
            // Settings may be null; every use below tolerates that, and null settings leave
            // Excel's spelling options untouched.
            var settings = options?.Settings;
            // Words in this set are skipped before any Excel check and are never corrected or
            // reported; the comparer is case-insensitive, so "Qtr" also covers "QTR" and "qtr".
            var customDictSet = new HashSet<string>(
                options?.CustomDictionary ?? Enumerable.Empty<string>(),
                StringComparer.OrdinalIgnoreCase);

            // These start as null so the finally block can tell which state was actually changed;
            // a null value makes the matching Restore call return at once.
            SavedSpellingOptions? savedOptions = null;
            string savedPrinter = null;
            Dictionary<string, Dictionary<int, bool>> savedPageBreaks = null;
            // Captured before the try so the finally block can always put these back, even if an
            // override below throws.
            var savedSpecialThanks = _excelApp.ScreenUpdating;
            var savedCalculation = _excelApp.Calculation;
            try
            {
                _excelApp.ScreenUpdating = false;
                // Manual calculation keeps each cell write-back below from triggering a
                // recalculation while the run is in progress.
                _excelApp.Calculation = XlCalculation.xlCalculationManual;

                savedOptions = ApplyOptions(settings);

                // The current printer is read before the switch but kept in savedPrinter only when
                // the switch succeeded, so RestorePrinter leaves the printer alone when nothing
                // was changed.
                var activePrinter = _excelApp.ActivePrinter;
                if (TrySwitchToVirtualPrinter())
                {
                    savedPrinter = activePrinter;
                    // Page-break display flags are captured only after a successful switch, and
                    // they are restored in the finally block together with the printer.
                    savedPageBreaks = SavePageBreaks();
                }

                var autoCorrectMap = BuildAutoCorrectMap();

                var corrections = new List<SpellCheckCorrection>();
                var errors = new List<SpellingError>();
                // Case-insensitive and shared across all sheets, so "Teh" and "teh" cost a single
                // Excel CheckSpelling call for the whole run.
                var spellingCache = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
                var context = new SpellCheckContext
                {
                    CustomDictSet = customDictSet,
                    AutoCorrectMap = autoCorrectMap,
                    SpellingErrors = errors,
                    AppliedCorrections = corrections,
                    SpellingCache = spellingCache,
                    CustomDictionaryPath = settings?.CustomDictionaryPath
                };

                var workbook = WorkbookHelper.GetTargetWorkbook(_excelApp, options?.WorkbookName);
                var sheets = WorkbookHelper.GetTargetSheets(workbook, options?.WorksheetNames);
                // Each sheet is either a Worksheet or a Chart sheet; an object of any other type
                // matches neither branch and is skipped.
                foreach (var sheetObj in sheets)
                {
                    if (sheetObj is Worksheet ws)
                    {
                        // Only very hidden sheets are skipped; ordinary hidden sheets are still
                        // checked and corrected.
                        if (ws.Visible == XlSheetVisibility.xlSheetVeryHidden) continue;
                        CollectFromCells(ws, context);
                        CollectFromShapes(ws.Name, ws.Shapes, context);
                        CollectFromEmbeddedCharts(ws, context);
                        CollectFromComments(ws, context);
                        CollectFromThreadedComments(ws, context);
                        // Headers and footers are read and corrected only when a virtual printer
                        // was activated for this run.
                        if (savedPrinter != null) CollectFromHeadersFooters(ws.Name, ws.PageSetup, context);
                    }
                    else if (sheetObj is Microsoft.Office.Interop.Excel.Chart chart)
                    {
                        if (chart.Visible == XlSheetVisibility.xlSheetVeryHidden) continue;
                        CollectFromChartSheet(chart, context, includeHeadersFooters: savedPrinter != null);
                    }
                }

                return SpellCheckResult.CreateSuccess(corrections, errors);
            }
            catch (Exception ex)
            {
                // Any exception that escapes the collectors ends the run here. Corrections already
                // written to the workbook stay in it, but the corrections and errors gathered so
                // far are not returned.
                return SpellCheckResult.CreateError($"Spell check failed: {ex.Message}");
            }
            finally
            {
                // The printer and page breaks are restored first, then calculation and screen
                // updating, then spelling options; the Restore helpers catch and log their own
                // errors.
                RestorePrinter(savedPrinter);
                RestorePageBreaks(savedPageBreaks);
                _excelApp.Calculation = savedCalculation;
                _excelApp.ScreenUpdating = savedSpecialThanks;
                RestoreOptions(savedOptions);
            }
        }

        /// <summary>
        /// Returns a snapshot of all five spelling options taken before any is changed, or null
        /// when no setting was requested, so RestoreOptions acts only when options were touched.
        /// Only non-null settings are applied: with IgnoreCaps set to true and the rest null, only
        /// IgnoreCaps changes, yet the snapshot still writes all five back.
        /// </summary>
        private SavedSpellingOptions? ApplyOptions(SpellCheckSettings settings)
        {
            if (settings == null) return null;
            if (settings.IgnoreCaps == null && settings.IgnoreMixedDigits == null &&
                settings.IgnoreFileNames == null && settings.SuggestMainOnly == null &&
                settings.DictLang == null)
            {
                return null;
            }

            var so = _excelApp.SpellingOptions;
            var saved = new SavedSpellingOptions
            {
                IgnoreCaps = so.IgnoreCaps,
                IgnoreMixedDigits = so.IgnoreMixedDigits,
                IgnoreFileNames = so.IgnoreFileNames,
                SuggestMainOnly = so.SuggestMainOnly,
                DictLang = so.DictLang
            };

            if (settings.IgnoreCaps != null) so.IgnoreCaps = settings.IgnoreCaps.Value;
            if (settings.IgnoreMixedDigits != null) so.IgnoreMixedDigits = settings.IgnoreMixedDigits.Value;
            if (settings.IgnoreFileNames != null) so.IgnoreFileNames = settings.IgnoreFileNames.Value;
            if (settings.SuggestMainOnly != null) so.SuggestMainOnly = settings.SuggestMainOnly.Value;
            if (settings.DictLang != null) so.DictLang = settings.DictLang.Value;

            return saved;
        }

        /// <summary>
        /// Errors are logged and swallowed, so a failed restore inside the finally block does not
        /// replace the CheckSpelling result with an exception.
        /// </summary>
        private void RestoreOptions(SavedSpellingOptions? saved)
        {
            if (saved == null) return;
            try
            {
                var so = _excelApp.SpellingOptions;
                so.IgnoreCaps = saved.Value.IgnoreCaps;
                so.IgnoreMixedDigits = saved.Value.IgnoreMixedDigits;
                so.IgnoreFileNames = saved.Value.IgnoreFileNames;
                so.SuggestMainOnly = saved.Value.SuggestMainOnly;
                so.DictLang = saved.Value.DictLang;
            }
            catch (Exception ex)
            {
                Log.Debug($"Failed to restore SpellingOptions: {ex.Message}");
            }
        }

        /// <summary>
        /// Switches <c>Application.ActivePrinter</c> to a virtual XPS/Imaging/PDF printer
        /// when one is installed. Returns true if a virtual printer was found and
        /// activated; false to leave the user's printer untouched.
        /// <para/>
        /// Excel's COM ActivePrinter property uses a combined "Name on Port" format
        /// (e.g. "Microsoft XPS Document Writer on Ne04:"). The port is resolved from
        /// the registry.
        /// </summary>
        protected virtual bool TrySwitchToVirtualPrinter()
        {
            // Each lookup returns null when its printer is not registered, so ?? falls through to
            // the next name. Setting ActivePrinter can still throw, and that is caught and treated
            // as no switch.
            try
            {
                var printerString = GetExcelPrinterString(PrinterXpsWriter)
                                 ?? GetExcelPrinterString(PrinterImgWriter)
                                 ?? GetExcelPrinterString(PrinterPdf);
                if (printerString == null) return false;
                _excelApp.ActivePrinter = printerString;
                return true;
            }
            catch (Exception ex)
            {
                Log.Debug($"Could not switch active printer to virtual printer: {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Returns Excel's combined printer string ("PrinterName on Port") for an
        /// installed printer by reading the PrinterPorts registry key. Returns null
        /// when the printer is not registered for any port (i.e. not a real installed printer).
        /// </summary>
        private string GetExcelPrinterString(string printerName)
        {
            try
            {
                using (var key = Registry.CurrentUser.OpenSubKey(PrinterPortsRegKey))
                {
                    if (key == null) return null;
                    // Returns at the first value name that matches case-insensitively, so later
                    // entries are never considered; if that entry's value is not a string, the
                    // result is null.
                    foreach (var name in key.GetValueNames())
                    {
                        if (!string.Equals(name, printerName, StringComparison.OrdinalIgnoreCase)) continue;
                        var value = key.GetValue(name) as string;
                        if (value == null) return null;
                        // The second comma-separated field is taken as the port. A value whose
                        // second field is "Ne04:" gives "Microsoft XPS Document Writer on Ne04:",
                        // and a value with no comma gives null.
                        var parts = value.Split(',');
                        return parts.Length >= 2 ? $"{name} on {parts[1]}" : null;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Could not read printer registry: {ex.Message}");
            }
            return null;
        }

        /// <summary>
        /// A null argument means no switch happened, so the user's printer is left as it is.
        /// </summary>
        private void RestorePrinter(string activePrinter)
        {
            if (activePrinter == null) return;
            try { _excelApp.ActivePrinter = activePrinter; }
            catch (Exception ex) { Log.Debug($"Could not restore active printer: {ex.Message}"); }
        }

        /// <summary>
        /// Records DisplayPageBreaks for every worksheet of every open workbook, keyed by workbook
        /// name and then worksheet index. A workbook that fails partway is logged and left out
        /// entirely, so it is not restored later either.
        /// </summary>
        private Dictionary<string, Dictionary<int, bool>> SavePageBreaks()
        {
            var saved = new Dictionary<string, Dictionary<int, bool>>();
            try
            {
                foreach (Workbook wb in _excelApp.Workbooks)
                {
                    try
                    {
                        var perSheet = new Dictionary<int, bool>();
                        foreach (Worksheet ws in wb.Worksheets)
                        {
                            perSheet[ws.Index] = ws.DisplayPageBreaks;
                        }
                        saved[wb.Name] = perSheet;
                    }
                    catch (Exception ex)
                    {
                        Log.Debug($"Could not save page breaks for workbook: {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Failed to save page break data: {ex.Message}");
            }
            return saved;
        }

        /// <summary>
        /// Matches sheets again by workbook name and worksheet index, so a workbook or sheet with
        /// no saved entry is left untouched. Each sheet has its own try, so one failure does not
        /// stop the others.
        /// </summary>
        private void RestorePageBreaks(Dictionary<string, Dictionary<int, bool>> savedPageBreaks)
        {
            if (savedPageBreaks == null) return;
            try
            {
                foreach (Workbook wb in _excelApp.Workbooks)
                {
                    try
                    {
                        if (!savedPageBreaks.TryGetValue(wb.Name, out var perSheet)) continue;
                        foreach (Worksheet ws in wb.Worksheets)
                        {
                            try
                            {
                                if (perSheet.TryGetValue(ws.Index, out var savedBreaks))
                                {
                                    ws.DisplayPageBreaks = savedBreaks;
                                }
                            }
                            catch (Exception ex)
                            {
                                Log.Debug($"Could not restore page breaks in '{wb.Name}': {ex.Message}");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.Debug($"Could not access workbook during page break restore: {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Failed to restore page break data: {ex.Message}");
            }
        }

        /// <summary>
        /// Reads the application's AutoCorrect "Replace text as you type" table
        /// into a case-insensitive map.
        /// </summary>
        protected virtual Dictionary<string, string> BuildAutoCorrectMap()
        {
            // Case-insensitive so ProcessText finds an entry whatever the casing of the misspelled
            // word; the casing of the output is set afterwards by ApplyCapitalization.
            var map = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            try
            {
                dynamic autoCorrect = _excelApp.AutoCorrect;
                // ReplacementList() with no argument is expected to return a 2-D array of entries;
                // any other result yields an empty map, so every misspelling is reported rather
                // than corrected.
                var lazyStorage = autoCorrect.ReplacementList();
                if (!(lazyStorage is object[,] list))
                {
                    return map;
                }
                // Column 1 holds the text to replace and column 2 its replacement. Rows missing
                // either are skipped, and a later row whose key differs only in case overwrites
                // the earlier one.
                int lowerBound = list.GetLowerBound(0);
                for (int i = lowerBound; i <= list.GetUpperBound(0); i++)
                {
                    var oldPhrase = list[i, 1] as string;
                    if (oldPhrase == null) continue;
                    var newPhrase = list[i, 2] as string;
                    if (newPhrase == null) continue;
                    map[oldPhrase] = newPhrase;
                }
            }
            catch (Exception ex)
            {
                // On failure, the entries read before the exception are kept and returned.
                Log.Debug($"something went wrong while building AutoCorrect map: {ex.Message}");
            }
            return map;
        }

        private void CollectFromCells(Worksheet worksheet, SpellCheckContext context)
        {
            // Value2 of a multi-cell range is a 2-D array, while a single-cell used range yields a
            // scalar, so both forms are handled below.
            Microsoft.Office.Interop.Excel.Range usedRange = worksheet.UsedRange;
            if (usedRange == null) return;

            int firstRow = usedRange.Row;
            int firstCol = usedRange.Column;
            object value = usedRange.Value2;

            if (value is object[,] cells)
            {
                // Array indices map to range-relative cell indices by r - rowStart + 1. With a
                // used range starting at B3 and lower bounds of 1, element [2,3] is Cells[2,3] and
                // address D4.
                int rowStart = cells.GetLowerBound(0);
                int colStart = cells.GetLowerBound(1);

                for (int r = rowStart; r <= cells.GetUpperBound(0); r++)
                {
                    for (int c = colStart; c <= cells.GetUpperBound(1); c++)
                    {
                        // Non-string values such as numbers and booleans fail the cast and are
                        // skipped along with blank text.
                        var text = cells[r, c] as string;
                        if (string.IsNullOrWhiteSpace(text)) continue;
                        // Formula results are not rewritten, so the formula keeps recalculating.
                        if ((bool)usedRange.Cells[r - rowStart + 1, c - colStart + 1].HasFormula) continue;

                        string cellRef = GetCellAddress(firstRow + (r - rowStart), firstCol + (c - colStart));
                        ProcessText(text, worksheet.Name, cellRef, context, out var corrected);
                        if (!string.Equals(corrected, text, StringComparison.Ordinal))
                        {
                            // Only cells whose text changed are written back, one COM write per
                            // cell.
                            usedRange.Cells[r - rowStart + 1, c - colStart + 1].Value2 = corrected;
                        }
                    }
                }
            }
            else if (value is string single)
            {
                if (string.IsNullOrWhiteSpace(single)) return;
                // HasFormula is checked on the range itself here because the used range is that
                // single cell.
                if ((bool)usedRange.HasFormula) return;
                var cellRef = GetCellAddress(firstRow, firstCol);
                ProcessText(single, worksheet.Name, cellRef, context, out var corrected);
                if (!string.Equals(corrected, single, StringComparison.Ordinal))
                {
                    usedRange.Value2 = corrected;
                }
            }
        }

        /// <summary>
        /// Used for both worksheet shapes and chart-sheet shapes. Per-shape read and write errors
        /// are handled inside the loop, while any other error stops the remaining shapes on this
        /// sheet but not the run.
        /// </summary>
        private void CollectFromShapes(string sheetName, Shapes shapes, SpellCheckContext context)
        {
            try
            {
                foreach (Shape shape in shapes)
                {
                    if (shape.TextFrame == null) continue;

                    string text;
                    // Shapes whose text cannot be read are skipped without logging.
                    try { text = shape.TextFrame.Characters().Text; }
                    catch (Exception) { continue; }

                    if (string.IsNullOrWhiteSpace(text)) continue;

                    // Shapes are reported with a "Shape:" reference instead of a cell address.
                    var cellRef = $"Shape:{shape.Name}";
                    ProcessText(text, sheetName, cellRef, context, out var corrected);
                    if (!string.Equals(corrected, text, StringComparison.Ordinal))
                    {
                        try
                        {
                            shape.TextFrame.Characters().Text = corrected;
                        }
                        catch (Exception ex)
                        {
                            Log.Debug($"Failed to write corrected text to shape '{shape.Name}': {ex.Message}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Error collecting from shapes: {ex.Message}");
            }
        }

        /// <summary>
        /// Walks the worksheet's <c>ChartObject</c> collection and spell-checks each
        /// embedded chart's title text plus the title on each axis.
        /// </summary>
        private void CollectFromEmbeddedCharts(Worksheet worksheet, SpellCheckContext context)
        {
            try
            {
                dynamic chartObjects = worksheet;
                // ChartObjects() is called through dynamic and enumerated as IEnumerable; each
                // chart has its own try, so one failing chart does not stop the others.
                foreach (dynamic chartObject in (System.Collections.IEnumerable)chartObjects.ChartObjects())
                {
                    try
                    {
                        ProcessEmbeddedChart(chartObject, worksheet, context);
                    }
                    catch (Exception ex)
                    {
                        Log.Debug($"Error processing embedded chart: {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Error collecting from embedded charts: {ex.Message}");
            }
        }

        /// <summary>
        /// Spell-checks a single <c>ChartObject</c>: the chart title plus the title on
        /// each axis. Axes that don't exist on the chart throw and are logged.
        /// </summary>
        private void ProcessEmbeddedChart(dynamic chartObject, Worksheet worksheet, SpellCheckContext context)
        {
            dynamic chart = chartObject.Chart;
            var sheetName = worksheet.Name;
            // References built from this look like "EmbeddedChart:Chart 1:ChartTitle" or
            // "EmbeddedChart:Chart 1:ValueAxisTitle".
            var chartName = $"EmbeddedChart:{(string)chartObject.Name}";

            // Chart-level title (e.g. "Quarterly Sales").
            if ((bool)chart.HasTitle)
            {
                var title = (string)chart.ChartTitle.Text;
                if (!string.IsNullOrWhiteSpace(title))
                {
                    ProcessText(title, sheetName, $"{chartName}:ChartTitle", context, out var correctedTitle);
                    if (!string.Equals(correctedTitle, title, StringComparison.Ordinal))
                    {
                        chart.ChartTitle.Text = correctedTitle;
                    }
                }
            }

            // Per-axis titles.
            foreach (var (axisType, axisGroup, axisLabel) in ChartAxisKinds)
            {
                // Each of the five axis kinds is tried separately, so an axis the chart lacks
                // throws and only that axis is skipped.
                try
                {
                    dynamic axis = chart.Axes(axisType, axisGroup);
                    if (!(bool)axis.HasTitle) continue;

                    var axisTitle = (string)axis.AxisTitle.Text;
                    if (string.IsNullOrWhiteSpace(axisTitle)) continue;

                    ProcessText(axisTitle, sheetName, $"{chartName}:{axisLabel}", context, out var correctedAxisTitle);
                    if (!string.Equals(correctedAxisTitle, axisTitle, StringComparison.Ordinal))
                    {
                        axis.AxisTitle.Text = correctedAxisTitle;
                    }
                }
                catch (Exception ex)
                {
                    Log.Debug($"Error collecting from embedded chart axis '{axisLabel}' in '{(string)chartObject.Name}': {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Spell-check Excel headers and footers (left/center/right for each).
        /// Only called when a virtual printer was activated for the run.
        /// </summary>
        private void CollectFromHeadersFooters(string sheetName, PageSetup pageSetup, SpellCheckContext context)
        {
            // All six sections run inside one try, so an error in one section stops the remaining
            // sections of this sheet.
            try
            {
                ProcessHeaderFooterSection(pageSetup.LeftHeader, "LeftHeader", v => pageSetup.LeftHeader = v, sheetName, context);
                ProcessHeaderFooterSection(pageSetup.CenterHeader, "CenterHeader", v => pageSetup.CenterHeader = v, sheetName, context);
                ProcessHeaderFooterSection(pageSetup.RightHeader, "RightHeader", v => pageSetup.RightHeader = v, sheetName, context);
                ProcessHeaderFooterSection(pageSetup.LeftFooter, "LeftFooter", v => pageSetup.LeftFooter = v, sheetName, context);
                ProcessHeaderFooterSection(pageSetup.CenterFooter, "CenterFooter", v => pageSetup.CenterFooter = v, sheetName, context);
                ProcessHeaderFooterSection(pageSetup.RightFooter, "RightFooter", v => pageSetup.RightFooter = v, sheetName, context);
            }
            catch (Exception ex)
            {
                Log.Debug($"Error collecting from headers/footers: {ex.Message}");
            }
        }

        /// <summary>
        /// The setter writes back to the matching PageSetup property and is called only when the
        /// text changed; the whole section string is checked as it stands.
        /// </summary>
        private void ProcessHeaderFooterSection(string text, string name, Action<string> setter, string sheetName, SpellCheckContext context)
        {
            if (string.IsNullOrWhiteSpace(text)) return;
            var cellRef = "HeaderFooter:" + name;
            ProcessText(text, sheetName, cellRef, context, out var corrected);
            if (!string.Equals(corrected, text, StringComparison.Ordinal))
            {
                setter(corrected);
            }
        }

        private void CollectFromChartSheet(Microsoft.Office.Interop.Excel.Chart chart, SpellCheckContext context, bool includeHeadersFooters)
        {
            // The chart sheet's name serves as the sheet name, and its references carry no
            // "EmbeddedChart:" prefix, for example plain "ChartTitle" or "ValueAxisTitle".
            var sheetName = chart.Name;
            CollectFromChartTitle(chart, sheetName, context);
            CollectFromChartAxisTitles(chart, sheetName, context);
            CollectFromShapes(sheetName, chart.Shapes, context);
            if (includeHeadersFooters) CollectFromHeadersFooters(sheetName, chart.PageSetup, context);
        }

        /// <summary>
        /// Spell-check the chart-level title (if any) on a standalone <c>Chart</c> sheet.
        /// </summary>
        private void CollectFromChartTitle(Microsoft.Office.Interop.Excel.Chart chart, string chartName, SpellCheckContext context)
        {
            try
            {
                if (!chart.HasTitle) return;
                // The title text is cast with as, so a non-string value is treated like an empty
                // title and skipped.
                var title = chart.ChartTitle.Text as string;
                if (string.IsNullOrWhiteSpace(title)) return;

                ProcessText(title, chartName, "ChartTitle", context, out var corrected);
                if (!string.Equals(corrected, title, StringComparison.Ordinal))
                {
                    chart.ChartTitle.Text = corrected;
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Error collecting from chart title: {ex.Message}");
            }
        }

        /// <summary>
        /// Spell-check the title on each primary and secondary axis of a standalone
        /// chart. Axes that don't exist on the chart throw and are logged.
        /// </summary>
        private void CollectFromChartAxisTitles(Microsoft.Office.Interop.Excel.Chart chart, string chartName, SpellCheckContext context)
        {
            foreach (var (axisType, axisGroup, axisLabel) in ChartAxisKinds)
            {
                try
                {
                    // The axis is held as object and accessed through dynamic for HasTitle and
                    // AxisTitle.
                    object axis = chart.Axes(axisType, axisGroup);
                    if (!(bool)((dynamic)axis).HasTitle) continue;

                    var axisTitle = ((dynamic)axis).AxisTitle.Text as string;
                    if (string.IsNullOrWhiteSpace(axisTitle)) continue;

                    ProcessText(axisTitle, chartName, axisLabel, context, out var correctedAxisTitle);
                    if (!string.Equals(correctedAxisTitle, axisTitle, StringComparison.Ordinal))
                    {
                        ((dynamic)axis).AxisTitle.Text = correctedAxisTitle;
                    }
                }
                catch (Exception ex)
                {
                    Log.Debug($"Error collecting from chart axis '{axisLabel}': {ex.Message}");
                }
            }
        }

        private void CollectFromComments(Worksheet worksheet, SpellCheckContext context)
        {
            // This loop has no local try, so a COM error here propagates to CheckSpelling and ends
            // the run with an error result.
            foreach (Microsoft.Office.Interop.Excel.Comment comment in worksheet.Comments)
            {
                // Passing Type.Missing for all three arguments reads the whole comment text
                // without changing it.
                string commentText = comment.Text(Type.Missing, Type.Missing, Type.Missing);
                if (string.IsNullOrWhiteSpace(commentText)) continue;

                string cellRef = GetCommentCellReference(comment);
                ProcessText(commentText, worksheet.Name, cellRef, context, out var corrected);
                if (!string.Equals(corrected, commentText, StringComparison.Ordinal))
                {
                    // Start=1 with Overwrite=true replaces the entire comment body.
                    comment.Text(corrected, 1, true);
                }
            }
        }

        /// <summary>
        /// Returns the address of the cell the comment is attached to.
        /// </summary>
        protected virtual string GetCommentCellReference(Microsoft.Office.Interop.Excel.Comment comment)
        {
            // A comment's Parent is its cell range; Address with both absolute flags false gives a
            // relative address such as "B4" without dollar signs.
            return ((dynamic)comment.Parent).Address[false, false];
        }

        /// <summary>
        /// Spell-check threaded comments attached to the sheet
        /// (<c>Worksheet.CommentsThreaded</c>), including each thread's replies.
        /// </summary>
        private void CollectFromThreadedComments(Worksheet worksheet, SpellCheckContext context)
        {
            try
            {
                // A single try covers every thread on the sheet, so an error stops the remaining
                // threads on this sheet, but other sheets continue.
                foreach (dynamic threadedComment in ((dynamic)worksheet).CommentsThreaded)
                {
                    var cellRef = GetThreadedCommentCellReference(threadedComment);
                    ProcessThreadedComment(threadedComment, worksheet.Name, cellRef, context);

                    // Replies are reported under the same cell reference as the thread they belong
                    // to.
                    foreach (dynamic reply in threadedComment.Replies)
                    {
                        ProcessThreadedComment(reply, worksheet.Name, cellRef, context);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug($"Error collecting from threaded comments: {ex.Message}");
            }
        }

        private void ProcessThreadedComment(dynamic threadedComment, string sheetName, string cellRef, SpellCheckContext context)
        {
            string text = (string)threadedComment.Text();
            if (string.IsNullOrWhiteSpace(text)) return;

            ProcessText(text, sheetName, cellRef, context, out var corrected);
            if (!string.Equals(corrected, text, StringComparison.Ordinal))
            {
                // Start 1 with Overwrite true replaces the whole comment text, matching the write
                // used for legacy comments.
                threadedComment.Text(corrected, 1, true);
            }
        }

        /// <summary>
        /// Returns the address of the cell a threaded comment is attached to,
        /// resolved through dynamic dispatch on the COM object.
        /// </summary>
        protected virtual string GetThreadedCommentCellReference(dynamic threadedComment)
        {
            return threadedComment.Parent.Address(false, false);
        }

        private void ProcessText(string text, string sheetName, string cellRef, SpellCheckContext context, out string correctedText)
        {
            var wordCorrections = new Dictionary<string, string>();

            // Words are runs of ASCII letters between word boundaries. "don't" yields "don" and
            // "t", an accented letter ends a word, and a run touching digits such as "abc1" is not
            // matched at all.
            foreach (Match match in Regex.Matches(text, @"\b[A-Za-z]+\b", RegexOptions.None, RegexTimeout))
            {
                string word = match.Value;
                if (context.CustomDictSet.Contains(word)) continue;
                // Each word goes through three steps: skip it if it is in the custom set, skip it
                // if Excel accepts it, and otherwise either queue an AutoCorrect replacement or
                // record an error.
                if (IsSpelledCorrectly(word, context.CustomDictionaryPath, context.SpellingCache)) continue;

                if (context.AutoCorrectMap.TryGetValue(word, out var correction))
                {
                    // Corrections are queued once per distinct spelling in this text, using a
                    // case-sensitive key. Errors are added for every occurrence, so a word
                    // misspelled twice with no entry yields two errors.
                    if (!wordCorrections.ContainsKey(word))
                    {
                        string actualCorrection = ApplyCapitalization(word, correction);
                        wordCorrections[word] = actualCorrection;
                    }
                }
                else
                {
                    string ctx = ExtractContext(text, match.Index, match.Length);
                    context.SpellingErrors.Add(new SpellingError(sheetName, cellRef, word, ctx));
                }
            }

            // Each queued correction replaces every whole-word occurrence of that exact casing.
            // With the entry teh→the, "Teh cat saw teh dog" queues "Teh"→"The" and "teh"→"the" and
            // becomes "The cat saw the dog", with two correction records.
            correctedText = text;
            foreach (var correction in wordCorrections)
            {
                correctedText = Regex.Replace(correctedText, @"\b" + Regex.Escape(correction.Key) + @"\b", correction.Value, RegexOptions.None, RegexTimeout);
                context.AppliedCorrections.Add(new SpellCheckCorrection(sheetName, cellRef, correction.Key, correction.Value));
            }
        }

        private bool IsSpelledCorrectly(string word, string customDictionaryPath, Dictionary<string, bool> cache)
        {
            // The cache is case-insensitive, so the first casing checked decides the result for
            // all casings; Type.Missing is passed when no custom dictionary path is set.
            if (cache.TryGetValue(word, out var cached)) return cached;
            var result = _excelApp.CheckSpelling(word, customDictionaryPath ?? Type.Missing, Type.Missing);
            cache[word] = result;
            return result;
        }

        /// <summary>
        /// Converts a 1-based column number to letters, decrementing before each digit. For column
        /// 28: c becomes 27, and 27 % 26 = 1 gives "B"; then 27 / 26 = 1 becomes 0 and gives "A";
        /// the result is "AB", or "AB5" for row 5. Column 26 gives "Z", and a column of zero or
        /// less gives just the row number.
        /// </summary>
        private static string GetCellAddress(int row, int col)
        {
            string colName = string.Empty;
            for (int c = col; c > 0; c /= 26)
            {
                c--;
                colName = (char)(((int)'A') + (c % 26)) + colName;
            }
            return colName + row;
        }

        /// <summary>
        /// "teh" gives "the", "Teh" gives "The" and "TEH" gives "THE". A one-letter capital word
        /// such as "I" counts as all caps, so its correction is fully uppercased. A word with a
        /// lowercase first letter returns the correction as stored.
        /// </summary>
        private static string ApplyCapitalization(string original, string correction)
        {
            if (string.IsNullOrEmpty(original) || string.IsNullOrEmpty(correction)) return correction;
            if (char.IsUpper(original[0]))
            {
                if (original.All(char.IsUpper)) return correction.ToUpperInvariant();
                return char.ToUpper(correction[0]) + correction.Substring(1);
            }
            return correction;
        }

        private static string ExtractContext(string text, int wordIndex, int wordLength)
        {
            // Takes up to 40 characters on each side, clipped to the text, and trims before adding
            // the ellipses. A 5-letter word at index 50 of 100 characters gives start 10 and end
            // 95, so 85 characters with "..." on both sides; a word at index 0 gets no leading
            // ellipsis.
            int start = Math.Max(0, wordIndex - ContextWindowChars);
            int end = Math.Min(text.Length, wordIndex + wordLength + ContextWindowChars);
            string ctx = text.Substring(start, end - start).Trim();
            if (start > 0) ctx = "..." + ctx;
            if (end < text.Length) ctx += "...";
            return ctx;
        }

        /// <summary>
        /// Snapshot of the five SpellingOptions values; as a struct it is wrapped in Nullable,
        /// where null means nothing was saved.
        /// </summary>
        private struct SavedSpellingOptions
        {
            public bool IgnoreCaps;
            public bool IgnoreMixedDigits;
            public bool IgnoreFileNames;
            public bool SuggestMainOnly;
            public int DictLang;
        }

        /// <summary>
        /// Each entry supplies the arguments to Chart.Axes and the label used as the reference
        /// suffix for that axis title.
        /// </summary>
        private static readonly (XlAxisType Type, XlAxisGroup Group, string Label)[] ChartAxisKinds = new[]
        {
            (XlAxisType.xlCategory, XlAxisGroup.xlPrimary, "CategoryAxisTitle"),
            (XlAxisType.xlValue, XlAxisGroup.xlPrimary, "ValueAxisTitle"),
            (XlAxisType.xlSeriesAxis, XlAxisGroup.xlPrimary, "SeriesAxisTitle"),
            (XlAxisType.xlCategory, XlAxisGroup.xlSecondary, "SecondaryCategoryAxisTitle"),
            (XlAxisType.xlValue, XlAxisGroup.xlSecondary, "SecondaryValueAxisTitle"),
        };

        /// <summary>
        /// Per-run state handed to every collector. The two lists grow in sheet order and are
        /// returned by CheckSpelling only when the run succeeds.
        /// </summary>
        private sealed class SpellCheckContext
        {
            public HashSet<string> CustomDictSet;
            public Dictionary<string, string> AutoCorrectMap;
            public List<SpellingError> SpellingErrors;
            public List<SpellCheckCorrection> AppliedCorrections;
            public Dictionary<string, bool> SpellingCache;
            public string CustomDictionaryPath;
        }
    }
}
