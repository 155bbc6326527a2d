#region Using Directives
using BelreVo.Interop.CoiDirector;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.Excel;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Excel = Microsoft.Office.Interop.Excel;
using Forms = System.Windows.Forms;
#endregion

namespace BelreVo.LEO.CoiHook.CydaDexBuilder {
    /// <summary>
    /// Interaction logic for CydaDexBuilder.xaml
    /// </summary>
    public partial class CydaDexBuilder : Utilities.Office.OfficeModalDialog {
        private void EnsureWindowFits() {
            try {
                Forms::Screen dialogScreen = Forms::Screen.FromHandle(_owner);
                var dpiScaleFactors = DpiHelper.GetDpiScaleFactors(_owner);
                // Working area size multiplied by the DPI scale factor; for example a 1040 high
                // working area at factor 1.0 gives a maximum height of 990.
                double maxHeight = (dialogScreen.WorkingArea.Size.Height * dpiScaleFactors.Y) - 50; // Subtract 50 to give space for title bar and allow wiggle room
                double maxWidth = (dialogScreen.WorkingArea.Size.Width * dpiScaleFactors.X) - 50;  // Subtract 50 to give space for edge and allow wiggle room
                
                // Minimums are capped too, otherwise a MinHeight or MinWidth above the cap would
                // push the window past the screen again.
                Height = Math.Min(Height, maxHeight);
                MinHeight = Math.Min(MinHeight, maxHeight);
                Width = Math.Min(Width, maxWidth);
                MinWidth = Math.Min(MinWidth, maxWidth);
            } catch (Exception exception) {
                Log.Error("Unable to adjust window sizing to fit", exception);
            }
        }

        public CydaDexBuilder(ExcelApplication excelApp, ICoiDirectorInternal coiDirector, IntPtr owner) :
            base(excelApp) {
            // Feature names the page can ask about through IsFeatureSupported; the lookup ignores
            // case.
            _supportedFeatures = new[] { "GranularLabelOptions" };
            _mre = new ManualResetEventSlim();
            try {
                InitializeComponent();
                MainThread.Init();
                _excelApp = excelApp;
                _coiDirector = coiDirector;

                _owner = owner;
                // The 1200 by 900 default applies only when no saved size could be restored;
                // either way the size is then capped to the screen.
                if (!WindowSizeTracker.RestoreWindowSize(this, _owner)) {
                    Height = 900;
                    Width = 1200;
                }
                EnsureWindowFits();

                _browser = CreateBrowser();
                dockPanelForBrowser.Children.Add(_browser);
            }
            catch (Exception exception) {
                Log.Error(exception);
            }
        }

        private void CloseBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) {
            e.CanExecute = true;
            e.Handled = true;
        }

        private void CloseBinding_Executed(object sender, ExecutedRoutedEventArgs e) {
            Close();
        }

        /// <summary>
        /// The window size is saved for the next restore before the browser is disposed; the
        /// browser may be null if creating it failed.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e) {
            try {
                WindowSizeTracker.PersistWindowSize(this);
                _browser?.Dispose();
            }
            catch (Exception exception) {
                Log.Error(exception);
            }
        }

        private BrowserControl CreateBrowser() {
            try {
                var browser = new BrowserControl();

                // Closing the page from inside the browser also closes the dialog.
                browser.Closed += (sender, e) => {
                    try {
                        Close();
                    }
                    catch (Exception exception) {
                        Log.Error(exception);
                    }
                };

                browser.LoadEnded += (status) => {
                    try {
                        // The panel starts hidden in XAML and is shown only once the page has
                        // finished loading.
                        dockPanelForBrowser.Visibility = Visibility.Visible;
                    }
                    catch (Exception exception) {
                        Log.Error(exception);
                    }
                };

                // Settings passed to the browser control that pick the hosted service and how it
                // is shown and authenticated.
                var appState = new Dictionary<string, object> {
                    { "HIDE_STATUS_BAR", true },
                    { "TOOLBAR", "" },
                    { "APP_LOG_STAMP", "CydaDexBuilder" },
                    { "AUTHENTICATION_METHOD", "otp" },
                    { "SHARE_COMPONENT_ARGS_WITH_POPUPS", true },
                    { "MULTI_PROCESS_MODE", true },
                    { "SERVICE_NAME", "cydadex-builder-my" },
                    { "SERVICE_LOCATION", "" }
                };

                browser.LoadFromAppState(appState);

                RegisterCallbacks(browser);

                return browser;
            }
            catch (Exception exception) {
                Log.Error(exception);
                return null;
            }
        }

        private void RegisterCallbacks(BrowserControl browser) {
            try {
                var jsRegistry = browser.BrowserWindow.jsPromiseRegistry;

                jsRegistry.RegisterFunction("CloseAndSendResult", CydaDexBuilderJsNamespace, CloseAndHandleResult);
                jsRegistry.RegisterFunction("LaunchCellRefPicker", CydaDexBuilderJsNamespace, LaunchCellRefPicker);
                jsRegistry.RegisterEvent("ReturnCellRefPickerResults", CydaDexBuilderJsNamespace);
                jsRegistry.RegisterAsyncFunction("GetCellContents", CydaDexBuilderJsNamespace, GetCellContentsAsync);
                jsRegistry.RegisterFunction("IsFeatureSupported", CydaDexBuilderJsNamespace, IsFeatureSupported);

            }
            catch (Exception exception) {
                Log.Error("Unable to register js callbacks", exception);
            }
        }

        private void SendCellRefPickerResult(RangeInfo result) {
            try {
                _browser.BrowserWindow.jsEventCallbackRegistry.Get("ReturnCellRefPickerResults", CydaDexBuilderJsNamespace)
                    .Execute(new object[] { JsonConvert.SerializeObject(result) });
            }
            catch (Exception exception) {
                Log.Error(exception);
            }
        }

        /// <summary>
        /// The dialog is closed before the output is placed, so the insertion and any prompt act on
        /// the sheet without the modal dialog in front. A null parse result means nothing is
        /// inserted.
        /// </summary>
        private void CloseAndHandleResult(Array arguments) {
            try {
                Close();
                var results = BrowserFunctionArgumentsParser.Parse<OutputData>(arguments);
                if (results == null) return;

                // The selection is recorded before the destination cell is selected, so the
                // placement helper still has the selection the user had.
                DataPlacementHelper.OriginalSelection = _excelApp.Selection;

                if (!string.IsNullOrWhiteSpace(results.DestinationCell)) {
                    _excelApp.SelectRange(_excelApp.GetRange(results.DestinationCell));
                }

                var undoInfo = new Utilities.Office.UndoInfo {
                    UndoEntryText = _insertUndoEntryText,
                    UseUndoConnector = !ContainsSet(results)
                };
                DataPlacementHelper.InsertWithPrompt(results, _excelApp, _coiDirector, _owner, true, undoInfo);
            }
            catch (Exception exception) {
                Log.Error("Error handling results", exception);
            }
        }

        private bool ContainsSet(OutputData results) {
            // Matches a formula starting like =CYDADEX("name="&#REF(1,2), case-insensitively; one
            // matching output is enough.
            var setRegex = new Regex(@"^=CYDADEX\(""\w+=""&#REF\(\d+,\d+\)\,", RegexOptions.Compiled | RegexOptions.IgnoreCase);

            return results.Output.Any(output => setRegex.IsMatch(output.Formula));
        }

        private void LaunchCellRefPicker(Array arguments) {
            try {
                // Stored so the picker can be relaunched with identical options after a rejected
                // cross-worksheet selection.
                _lastLaunchCellRefPickerArguments = arguments;
                var parsedArguments = BrowserFunctionArgumentsParser.Parse<LaunchCellRefInput>(arguments);
                var cellRefPicker = new CellRefPickerForm(parsedArguments?.UseRangeSelection ?? false, _excelApp);
                if (!string.IsNullOrWhiteSpace(parsedArguments?.Title)) cellRefPicker.SetTitle(parsedArguments.Title);
                cellRefPicker.Closed += CellRefPickerClosed;
                // The dialog is hidden rather than closed so the browser and its state survive
                // while the user picks cells in the sheet.
                Hide();
                cellRefPicker.Show(new WindowWrapper(_excelApp.Hwnd));
            }
            catch (Exception exception) {
                Log.Error("Error launching cell ref picker", exception);
            }
        }

        private bool IsInOtherWorksheet(string address) {
            try {
                var range = _excelApp.SafeGetRange(address);
                // Compared as object references to tell whether the range lies on another sheet.
                // An address that does not resolve, or any error, counts as the same sheet, so it
                // is not rejected.
                return range != null && (object)range.Worksheet != (object)_excelApp.ActiveWorksheet;
            }
            catch (Exception exception) {
                Log.Error(exception);
                return false;
            }
        }

        /// <summary>
        /// Runs when the picker form closes. A selection outside the active worksheet is rejected
        /// unless the page allowed cross-worksheet references; the picker is then reopened with the
        /// same arguments, and the builder stays hidden.
        /// </summary>
        private void CellRefPickerClosed(object sender, EventArgs e) {
            try {
                var cellRefPicker = sender as CellRefPickerForm;
                if (cellRefPicker != null) {
                    var selectedCell = cellRefPicker.SelectedCellAddress?.TrimStart('=');
                    var parsedArguments = BrowserFunctionArgumentsParser.Parse<LaunchCellRefInput>(_lastLaunchCellRefPickerArguments);

                    if (!(parsedArguments?.AllowCrossWorksheetReferences ?? false) && IsInOtherWorksheet(selectedCell)) {
                        // Deferred through the dispatcher so the message and the new picker are
                        // shown after the closing form has finished its Closed handling.
                        Dispatcher.BeginInvoke(new Action(() => {
                            CustomDialog.ShowMessage("Please select a cell inside the active worksheet.");
                            LaunchCellRefPicker(_lastLaunchCellRefPickerArguments);
                        }));
                        return;
                    }

                    var info = new RangeInfo(_excelApp, selectedCell);
                    SendCellRefPickerResult(info);
                }
                // The builder was hidden while the picker was open; it is shown modally again
                // after the result has been sent, including when the sender was not a picker form.
                Dispatcher.BeginInvoke(new Action(RelaunchCydaDexBuilder));
            }
            catch (Exception exception) {
                Log.Error(exception);
            }
        }

        private void RelaunchCydaDexBuilder() {
            try {
                ShowModalDialog();
            }
            catch (Exception exception) {
                Log.Error("Error relaunching =CydaDex Builder", exception);
            }
        }

        private void GetCellContentsAsync(Array arguments, ref object result) {
            try {
                // Reset before posting so a Set left over from an earlier call cannot release this
                // wait early; the result is cleared so a failed read serializes as null instead of
                // stale data.
                _mre.Reset();
                _getCellContentsResult = null;
                // Excel interop calls are made on the main thread, so the range read is posted
                // there rather than run on the browser's callback thread.
                MainThread.Post(new SendOrPostCallback(o => {
                    try {
                        var parsedArguments = BrowserFunctionArgumentsParser.Parse<RangeInfo>(arguments);
                        // With no arguments or an empty address, the active cell is read instead.
                        string address = parsedArguments == null || string.IsNullOrWhiteSpace(parsedArguments.Address)
                            ? _excelApp.ActiveCellAddress
                            : parsedArguments.Address;

                        _getCellContentsResult = new RangeInfo(_excelApp, address);
                    } catch (Exception exception) {
                        Log.Error("Unable to get cell contents", exception);
                    } finally {
                        _mre.Set();
                    }
                }), null);
                // Blocks this callback thread until the posted work on the main thread calls Set;
                // the finally block guarantees Set runs even if reading the range throws, so the
                // wait always ends.
                _mre.Wait();
                result = JsonConvert.SerializeObject(_getCellContentsResult);
            }
            catch (Exception exception) {
                Log.Error("Unable to coordinate getting cell contents", exception);
            }
        }

        private void IsFeatureSupported(Array arguments, ref object result) {
            try {
                // The reply is the JSON text true or false; if parsing throws, result is left
                // unchanged.
                var targetFeature = BrowserFunctionArgumentsParser.Parse<string>(arguments);
                var isSupported = Array.Exists(_supportedFeatures,
                    feature => feature.Equals(targetFeature, StringComparison.OrdinalIgnoreCase));
                result = JsonConvert.SerializeObject(isSupported);
            }
            catch (Exception exception) {
                Log.Error("Unable to check if feature is supported", exception);
            }
        }

        #region Nested Types
        internal partial class RangeInfo
        {
            public RangeInfo()
            {
            }

            public RangeInfo(ExcelApplication excel, string address)
            {
                PopulateProperties(excel, address);
            }

            /// <summary>
            /// Sets JSON properties for all cells in the given address.
            /// </summary>
            private void PopulateProperties(ExcelApplication excel, string address)
            {
                try
                {
                    Address = CleanAddress(address, excel);
                    Values = new Dictionary<string, string>();
                    // Values starts empty, so a blank address or an unresolved range still
                    // serializes with an empty map.
                    if (string.IsNullOrWhiteSpace(Address)) return;

                    var range = excel.GetRange(address);
                    if (range == null) return;

                    foreach (Excel.Range item in range.Cells)
                    {
                        string content = item.GetContentAsString();
                        // Empty cells are left out; keys are cleaned addresses of the cells that
                        // have content.
                        if (!string.IsNullOrEmpty(content)) Values[CleanAddress(item.SafeGetAddress(true), excel)] = content;
                    }
                }
                catch (Exception exception)
                {
                    Log.Error(exception);
                }
            }

            private string CleanAddress(string address, ExcelApplication excel)
            {
                // Blank input gives an empty string rather than passing it on to the cleaner.
                if (string.IsNullOrWhiteSpace(address)) return "";
                return ExcelCellAddressCleaner.CleanAddress(address, excel.ActiveWorkbookName, excel.ActiveWorksheetName);
            }
        }

        private partial class LaunchCellRefInput {
        }
        #endregion
    }
}
