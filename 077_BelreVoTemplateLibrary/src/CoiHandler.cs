/*
 * Implements the COM component the host director calls with named action events: it opens library
 * templates as new Excel workbooks or PowerPoint presentations, opens permitted links, refreshes
 * the template menu, and logs usage for worksheets that were created from templates.
 * ProcessCommand dispatches each event by ActionID. The menu update sets the ribbon XML setting
 * now and clears it again about five seconds later. The director setter must run before any
 * command, because it stores the static Director and builds the Excel wrapper that the open and
 * refresh paths rely on. RefreshUsage reads tag names from the chosen sheets, parses each one into
 * WorksheetUsageInfo, and sends one usage record per valid tag.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.CoiDirector;
using System.Diagnostics;
using BelreVo.Interop.Environment;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TemplateLibrary
{
    [ComVisible(true)]
    [ProgId("TemplateLibrary.CoiHandler")]
    [Guid("61F5533C-03AD-47B1-878E-5721F2A50AD6")]
    public partial class CoiHandler : ICoiComponent
    {
        /// <summary>
        /// Action IDs matched in ProcessCommand, the director setting key that holds the menu
        /// ribbon XML, and the defined name that tags template worksheets.
        /// </summary>
        internal class Constants
        {
            public const string UpdateMenu = "TemplateLibrary.UpdateMenu";
            public const string Template   = "TemplateLibrary.Template";
            public const string RefreshUsage = "TemplateLibrary.RefreshUsage";
            public const string OpenUrl         = "TemplateLibrary.OpenUrl";
            public const string MenuContent = "TemplateLibrary.OfficeMenu.TL2022Content";
            public const string WorksheetNameTag = "__ALVATEC_TL_KW__";
        }

        private readonly TemplateListManager _templateListHandler = new TemplateListManager();
        /// <summary>
        /// Pending delayed task that clears the menu content setting; it is replaced only once the
        /// previous one has completed.
        /// </summary>
        private System.Threading.Tasks.Task  _resetMenu;
        /// <summary>
        /// Static, so it is shared by every instance of this component and is read by the delayed
        /// clearing task.
        /// </summary>
        private static ICoiDirectorInternal  Director { get; set; }
        private ExcelApplication _excel;

        /// <summary>
        /// Parsed form of one worksheet's tag name: the sheet's current name, the template key, and
        /// the sheet name inside the template.
        /// </summary>
        internal class WorksheetUsageInfo
        {
            public string      ActualWorksheetName { get; private set; }
            public TemplateKey TemplateKey { get; private set; }
            public string      TemplateSheetName { get; private set; }

            /// <summary>
            /// A null key, which is the state returned for malformed or empty input, counts as
            /// invalid.
            /// </summary>
            public bool IsValid => TemplateKey?.IsValid ?? false;

            /// <summary>
            /// Returns a new WorksheetUsage object based on Excel Named value
            /// on the worksheet.
            /// </summary>
            public static WorksheetUsageInfo NewFromExcelName(string actualWorksheet, string excelNameValue)
            {
                // Malformed or empty values return this blank instance rather than null, so
                // callers filter them out through IsValid.
                var usageInfo = new WorksheetUsageInfo();
                // Excel gives the value of a text name as a formula such as ="text", so the
                // leading =" and the trailing quote are both required.
                if (!excelNameValue.StartsWith("=\"") || !excelNameValue.EndsWith("\""))
                {
                    TLLog.Error($"Unexpected Excel name value: '{excelNameValue}'");
                    return usageInfo;
                }

                // Strips the two leading characters and the one trailing quote: for ="abc" (length
                // 6), Substring(2, 3) gives abc.
                var value = excelNameValue.Substring(2, excelNameValue.Length - 3);
                if (string.IsNullOrWhiteSpace(value))
                {
                    TLLog.TraceMsg($"Empty Excel value");
                    return usageInfo;
                }

                // The text is split into template key and template sheet name on the asterisk
                // separator.
                var (templateKey, templateSheet) = Utilities.SplitFromLast(value, "*");
                // Excel escapes a quote inside a string literal by doubling it, so "" is turned
                // back into a single quote here.
                templateSheet                    = templateSheet.Replace("\"\"", "\"");

                usageInfo.ActualWorksheetName = actualWorksheet;
                usageInfo.TemplateKey          = new TemplateKey(templateKey);
                usageInfo.TemplateSheetName    = templateSheet;

                return usageInfo;
            }

            /// <summary>
            /// Adds one property per category level, each holding that level's cumulative path:
            /// category A/B/C gives category0=A, category1=A/B and category2=A/B/C.
            /// </summary>
            public Dictionary<string, object> GetUsageProperties()
            {
                var properties = new Dictionary<string, object>
                {
                    { "templateFilename", TemplateKey.Filename },
                    { "categoryFull",     TemplateKey.Category },
                    { "templateSheet",    TemplateSheetName },
                    { "userSheetRenamed", ActualWorksheetName != TemplateSheetName }
                };

                var items     = TemplateKey.Category.Split('/');
                var partialName = "";
                for (var i = 0; i < items.Length; i++)
                {
                    partialName += items[i];
                    properties.Add($"category{i}", partialName);
                    partialName += "/";
                }

                return properties;
            }
        }
        #region ICoiComponent implementation
        void ICoiComponent.ProcessCommand(ICoiEvent coiEvent)
        {
            // Missing properties come back as an empty string instead of throwing; this needs the
            // event to also implement ICoiEvent2.
            string SafeGetProperty(string prop)
            {
                if (!((ICoiEvent2)coiEvent).PropertyExists(prop))
                {
                    return "";
                }

                return coiEvent.GetProperty(prop).ToString();
            }
            string GetTag() => SafeGetProperty("BUTTON_TAG");

            switch (coiEvent.ActionID)
            {
                // This case alone falls through to the menu refresh after the switch; every other
                // case returns before it.
                case Constants.UpdateMenu:
                    // Nothing to do, the _resetMenu below covers this
                    break;

                case Constants.Template:
                    OpenFile(GetTag());
                    return;

                case Constants.RefreshUsage:
                    {
                        var operationId = SafeGetProperty("operationId");
                        var refreshScope = SafeGetProperty("refreshScope");
                        RefreshUsage(operationId, refreshScope);
                        return;
                    }

                case Constants.OpenUrl:
                    OpenUrl(GetTag());
                    return;

                default:
                    TLLog.Error($"Received unexpected event: '{coiEvent.ActionID}' tagged '{GetTag()}'", null);
                    return;
            }

            // At most one clearing task is pending at a time, so repeated updates within five
            // seconds do not queue up several clears.
            if (_resetMenu == null || _resetMenu.IsCompleted)
            {
                // Once five seconds have passed, the menu content setting is cleared to an empty
                // string.
                _resetMenu = Task.Delay(5000).ContinueWith(t => Director?.SetSetting(Constants.MenuContent, ""));
            }

            // The current ribbon XML is published straight away; the task above empties it again
            // later.
            Director.SetSetting(Constants.MenuContent, _templateListHandler.GetUpdatedRibbonXml());
        }

        /// <summary>
        /// CoiDirector requires direct access to the internal CoiDirector
        /// implementation in order to access functions not exposed via the
        /// public interface.  The director exposes function via this 
        /// property.
        /// </summary>
        ICoiDirectorInternal ICoiComponent.CoiDirectorInternal
        {
            // Must be set before any command is processed. The host application is cast with as,
            // so a host that is not Excel gives a wrapper around null.
            set
            {
                Director = value;
                _excel = new ExcelApplication(((ICoiContext)Director.Context).Application as Microsoft.Office.Interop.Excel.Application);
            }
        }
        #endregion

        /// <summary>
        /// Gets a local copy of the template and opens it in a new PowerPoint process; files that
        /// are not PowerPoint files are silently ignored.
        /// </summary>
        void OpenAsNewPresentation(string templateRelativePath)
        {
            try
            {
                // Download the template file.

                // Uses cache if available.
                var downloadedFile = _templateListHandler.GetTemplateFile(templateRelativePath);
                // An empty path means the download failed; the user sees a dialog and nothing is
                // opened.
                if (string.IsNullOrEmpty(downloadedFile))
                {
                    TLLog.DisplayErrorMsg($"Failed to download Presentation '{templateRelativePath}'.\nPlease try again, and if it keeps happening please contact BelreVo Support (support@belrevo.example).");
                    return;
                }

                var ext = Path.GetExtension(downloadedFile);
                if (ext == ".pptx" || ext == ".ppt" || ext == ".pptm")
                {
                    var startInfo = new ProcessStartInfo
                                    {
                                        FileName     = "powerpnt.exe",
                                        Arguments    = $"/N \"{downloadedFile}\""
                    };
                    new Process { StartInfo = startInfo }.Start();
                }
            }
            catch (Exception ex)
            {
                TLLog.DisplayErrorMsg($"Failed to open presentation '{templateRelativePath}' ", ex);
            }
        }

        /// <summary>
        /// Creates a new workbook from the downloaded template, optionally triggers a data refresh,
        /// records the template in the history, and, when morph settings are present, updates the
        /// recently viewed list in the background.
        /// </summary>
        void OpenAsNewWorkbook(string templateRelativePath)
        {
            try
            {
                // Download the template file.

                // Uses cache if available.
                var downloadedFile = _templateListHandler.GetTemplateFile(templateRelativePath);
                if (string.IsNullOrEmpty(downloadedFile))
                {
                    TLLog.DisplayErrorMsg($"Failed to download template '{templateRelativePath}'.\nPlease try again, and if it keeps happening please contact BelreVo Support (support@belrevo.example).");
                    return;
                }

                // Workbooks.Add with a file path creates a new workbook based on that file rather
                // than opening the file itself.
                _excel.Workbooks.Add(downloadedFile).Activate();
                
                // Refresh the workbook before opening, if there are refresh on open configuration
                // sheets in the template.
                if (_templateListHandler.RefreshOnOpenWorkbook(templateRelativePath))
                {
                    // The elapsed time covers only the PostCoiEvent call, because the refresh
                    // itself is requested through an event.
                    var startTime = DateTime.UtcNow;

                    // Refresh all queries by telling Harmonized to refresh via the Harmonized refresh CoiEvent.
                    var refreshCoiEvent       = new BelreVo.Interop.CoiEvent.CoiEventImplClass() as ICoiEvent;
                    refreshCoiEvent.ActionID = "HarmonizedRefresh.Workbook";
                    Director.PostCoiEvent(refreshCoiEvent);

                    var elapsedTime = DateTime.UtcNow - startTime;
                    TLLog.TraceMsg($"Refresh of {templateRelativePath} took {elapsedTime.TotalSeconds} s");
                }
                                
                // Reading the template list entry can throw KeyNotFoundException, which the first
                // catch logs without showing a dialog; the workbook stays open in that case.
                _templateListHandler.TemplateHistory.Opened(templateRelativePath, _templateListHandler.TemplateList.Templates[templateRelativePath]);
                _templateListHandler.TemplateHistory.Save();

                if (new EnvironmentManagerClass().GetMorphSettings(out var _, out var _))
                {
                    // Runs without being awaited, so any exception is caught and logged inside the
                    // task, since nothing else would observe it.
                    Task.Run(() =>
                     {
                         try
                         {
                             _templateListHandler.UpdateRecentlyViewed(templateRelativePath);
                         }
                         catch (Exception ex)
                         {
                             TLLog.Error($"Failed to update recently viewed list for '{templateRelativePath}'", ex);
                         }
                     });
                }
            }
            catch (KeyNotFoundException notFoundEx)
            {
                TLLog.Error($"Invalid key: '{templateRelativePath}'", notFoundEx);
            }
            catch (Exception ex)
            {
                var errorMsg = $"Failed to open template '{templateRelativePath}'";
                // When Excel raised the exception, its own message is added to the text the user
                // sees.
                if (ex.Source == "Microsoft Excel")
                {
                    errorMsg = $"Excel failed to open template '{templateRelativePath}'\nExcel error: {ex.Message}";
                }

                TLLog.DisplayErrorMsg(errorMsg, ex);
            }
        }

        /// <summary>
        /// Routes on the extension of the template key: the three PowerPoint extensions open a
        /// presentation, and every other extension is treated as Excel.
        /// </summary>
        void OpenFile(string templateRelativePath)
        {
            var key = new TemplateKey(templateRelativePath);
            if (key.Extension == ".pptx" || key.Extension == ".ppt" || key.Extension == ".pptm")
            {
                // PowerPoint
                OpenAsNewPresentation(templateRelativePath);
            }
            else
            {
                // Excel
                OpenAsNewWorkbook(templateRelativePath);
            }
        }

        void OpenUrl(string url)
        {
            // Only the http, https and syvarel schemes are launched; any other tag is ignored
            // without a message.
            if (url.StartsWith("http:") || url.StartsWith("https:") || url.StartsWith("syvarel:"))
            {
                Process.Start(url);
            }
        }

        /// <summary>
        /// Logs one usage record per tagged template worksheet within the scope: Workbook means all
        /// sheets in the active workbook, Worksheet means the selected sheets, and Selection means
        /// the selected sheets only when all cells are selected. Any other scope logs nothing.
        /// </summary>
        void RefreshUsage(string operationId, string refreshScope)
        {
            // Maps worksheet name to the value of its tag name. An exception is logged and ends
            // the scan, and whatever was collected up to that point is returned.
            Dictionary<string, string> GetTLTagsFromExcel(Microsoft.Office.Interop.Excel.Sheets sheets)
            {
                var dictionary = new Dictionary<string, string>();

                try
                {
                    foreach (var worksheet in GetNonCacheWorksheets(sheets))
                    {
                        foreach (Microsoft.Office.Interop.Excel.Name name in worksheet.Names)
                        {
                            var names = name?.Name;
                            if (string.IsNullOrWhiteSpace(names))
                            {
                                continue;
                            }

                            // Accepts both the sheet-scoped form "Sheet!__ALVATEC_TL_KW__" and
                            // the bare name.
                            if (!names.EndsWith("!__ALVATEC_TL_KW__") && names != "__ALVATEC_TL_KW__")
                            {
                                continue;
                            }

                            dictionary.Add(worksheet.Name, name.Value);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.Error("GetKeywords failed", ex);
                }

                return dictionary;
            }

            // The worksheet named __FDSCACHE__ is left out of the scan.
            IEnumerable<Microsoft.Office.Interop.Excel._Worksheet> GetNonCacheWorksheets(Microsoft.Office.Interop.Excel.Sheets sheets)
            {
                return ExcelApplication.GetWorksheets(sheets)
                                       .Cast<Microsoft.Office.Interop.Excel._Worksheet>()
                                       .Where(worksheet => !worksheet.Name.Equals("__FDSCACHE__"));
            }

            // The workbook-level properties added to every record; operationId is included only
            // when the event supplied one.
            var properties = new Dictionary<string, string>()
            {
                { "workbookId", _excel.GetWorkbookId() }
            };

            if (!string.IsNullOrWhiteSpace(operationId))
            {
                properties.Add("operationId", operationId);
            }

            Microsoft.Office.Interop.Excel.Sheets sheets = null;
            switch (refreshScope)
            {
                case "Workbook":
                    sheets = _excel.SheetsInActiveWorkbook;
                    break;
                
                case "Worksheet":
                    sheets = _excel.SelectedSheetsInActiveWindow;
                    break;

                case "Selection":
                    if (_excel.IsSelectedAllCells)
                    {
                        sheets = _excel.SelectedSheetsInActiveWindow;
                    }
                    break;
            }

            var tlTagsFromExcel = sheets == null ? null
                                               : GetTLTagsFromExcel(sheets);
            if (tlTagsFromExcel == null || tlTagsFromExcel.Count == 0)
            {
                return;
            }

            foreach (var tlEntry in tlTagsFromExcel)
            {
                var usageInfo = WorksheetUsageInfo.NewFromExcelName(tlEntry.Key, tlEntry.Value);
                // Malformed tags are skipped one by one, so they do not stop the records for the
                // other sheets.
                if (usageInfo == null || !usageInfo.IsValid)
                {
                    continue;
                }

                var usageProperties = usageInfo.GetUsageProperties();
                var properties2 = new Dictionary<string, string>
                {
                    { "tl", "@JSON:"  + Newtonsoft.Json.JsonConvert.SerializeObject(usageProperties) },
                    { "leo", "@JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(properties) }
                };

                TLLog.TraceMsg($"About to log '{Newtonsoft.Json.JsonConvert.SerializeObject(properties2)}'");
                Log.Usage("templateLibrary.Refresh", properties2);
            }
        }
    }
}
