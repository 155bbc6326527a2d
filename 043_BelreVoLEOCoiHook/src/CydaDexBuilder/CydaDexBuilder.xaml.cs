/*
 * Hosts a web page inside a modal dialog over Excel and connects the page's JavaScript API to
 * Excel operations. The constructor sizes the window to fit the owner's screen and then creates
 * the browser, which gets handlers registered under the builder's namespace. Picking a cell hides
 * the dialog and shows a picker form. When the picker closes, the picked range's addresses and
 * values go back to the page as an event, and the dialog is shown again. GetCellContents reads a
 * range on the main thread while the calling thread waits on a reset event, and CloseAndSendResult
 * closes the dialog and places the page's output formulas into the workbook.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Text.RegularExpressions;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.CellRefPicker;
using Forms = System.Windows.Forms;

namespace BelreVo.LEO.CoiHook.CydaDexBuilder
{
    /// <summary>
    /// Interaction logic for CydaDexBuilder.xaml
    /// </summary>
    public partial class CydaDexBuilder : OfficeModalDialog
    {
        internal partial class RangeInfo
        {
            #region Constructors
            /// <summary>
            /// Leaves Address and Values null, unlike the reading constructor, which always assigns
            /// Values before any early return.
            /// </summary>
            public RangeInfo() { }

            /// <summary>
            /// Set to an empty string when the given address is blank. Otherwise it holds the
            /// address as resolved against the active workbook and worksheet.
            /// </summary>
            public string Address { get; set; }

            /// <summary>
            /// The contents of the range's non-empty cells, by their cleaned addresses.
            /// </summary>
            public Dictionary<string, string> Values { get; set; }

            /// <summary>
            /// Reads Excel at once. Any failure is logged, not thrown, so the instance may come
            /// back only partly filled.
            /// </summary>
            public RangeInfo(ExcelApplication excel, string address)
            {
                PopulateProperties(excel, address);
            }
            #endregion
            #region Helper Methods

            /// <summary>
            /// A blank address short-circuits to an empty string without calling the cleaner. Any
            /// other address is cleaned relative to the active workbook and worksheet names.
            /// </summary>
            private string CleanAddress(string address, ExcelApplication excel)
            {
                if (string.IsNullOrWhiteSpace(address))
                {
                    return "";
                }

                return ExcelCellAddressCleaner.CleanAddress(address, excel.ActiveWorkbookName, excel.ActiveWorksheetName);
            }

            private void PopulateProperties(ExcelApplication excel, string address)
            {
                try
                {
                    Address = CleanAddress(address, excel);
                    // Values is created before either early return, so a blank address or an
                    // unresolved range still yields an empty dictionary. It stays null only if
                    // cleaning the address throws first.
                    Values = new Dictionary<string, string>();
                    if (string.IsNullOrWhiteSpace(Address))
                    {
                        return;
                    }

                    // The range is looked up with the caller's raw address, not the cleaned
                    // Address.
                    var range = excel.GetRange(address);
                    if (range == null)
                    {
                        return;
                    }

                    // Cells with empty contents are skipped, so Values holds only non-empty cells.
                    // Each key is the cleaned address of that single cell, and a repeated key
                    // keeps the later value.
                    foreach (Range cell in range.Cells)
                    {
                        var value = cell.GetContentAsString();
                        if (!string.IsNullOrEmpty(value))
                        {
                            Values[CleanAddress(cell.SafeGetAddress(true), excel)] = value;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.Error(ex);
                }
            }

            #endregion
        }

        #region class LaunchCellRefInput

        // this class needs to exist in order for CellRefPickerForm to stay open while the
        // cell selection is made; originally the parameters were passed separately, but that
        // would result in an error of "class has more than 32 parameters"
        private partial class LaunchCellRefInput
        {
            /// <summary>
            /// Holds the picker options read from the page's arguments. A null parse result is
            /// treated as all defaults by the callers.
            /// </summary>
            public LaunchCellRefInput() { }

            public string Title { get; set; }

            public bool UseRangeSelection { get; set; }

            /// <summary>
            /// When false, a pick outside the active worksheet is rejected and the picker is
            /// reopened.
            /// </summary>
            public bool AllowCrossWorksheetReferences { get; set; }
        }

        #endregion

        /// <summary>
        /// Lets the thread in GetCellContentsAsync block until the main-thread read of Excel has
        /// finished.
        /// </summary>
        private ManualResetEventSlim _mre = new ManualResetEventSlim();

        /// <summary>
        /// The namespace of the builder's functions and events in the page's JavaScript API.
        /// </summary>
        private const string CydaDexBuilderJsNamespace = "ALVATEC.promise.cydadexBuilder";

        private readonly ExcelApplication _excelApp;
        private readonly ICoiDirectorInternal _coiDirector;
        private readonly IntPtr _owner;
        private readonly BrowserControl _browser;
        /// <summary>
        /// Written on the main thread inside GetCellContentsAsync and read by the waiting thread
        /// only after the event is set.
        /// </summary>
        private RangeInfo _getCellContentsResult;

        /// <summary>
        /// Excel's window as the owner of a WinForms window.
        /// </summary>
        private class WindowWrapper : Forms.IWin32Window
        {
            /// <summary>
            /// Wraps Excel's window handle so the WinForms picker can be shown owned by Excel.
            /// </summary>
            public WindowWrapper(IntPtr handle)
            {
                Handle = handle;
            }

            public IntPtr Handle { get; }
        }

        /// <summary>
        /// Every step is inside one try block. A failure is logged, which can leave the dialog
        /// without a browser.
        /// </summary>
        public CydaDexBuilder(ExcelApplication excelApp, ICoiDirectorInternal coiDirector, IntPtr owner) : base(excelApp)
        {
            try
            {
                InitializeComponent();
                MainThread.Init();
                _excelApp = excelApp;
                _coiDirector = coiDirector;
                _owner = owner;

                // A saved size is used when one can be restored. Otherwise the size falls back to
                // 900 by 1200.
                if (!WindowSizeTracker.RestoreWindowSize(this, _owner))
                {
                    Height = 900;
                    Width = 1200;
                }
                // This runs after the size is chosen, so both restored and default sizes get
                // clamped to the screen.
                EnsureWindowFits();                
                _browser = CreateBrowser();
                dockPanelForBrowser.Children.Add(_browser);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void EnsureWindowFits()
        {
            try
            {
                // The limits are the owner screen's working area times the DPI factor, less a
                // 50-unit margin. For example, a 1024 by 768 area with factor 1 gives limits of
                // 974 and 718, so the default Width 1200 becomes 974 and the Height 900 becomes
                // 718.
                var owningScreen = Forms.Screen.FromHandle(_owner);
                var dpi = DpiHelper.GetDpiScaleFactors(_owner);
                var heightLimit = owningScreen.WorkingArea.Size.Height * dpi.Y - 50;
                var widthLimit = owningScreen.WorkingArea.Size.Width * dpi.X - 50;

                // make sure our default height is below the height of the owning monitor
                Height = Math.Min(Height, heightLimit);
                // make sure our min height is below the height of the owning monitor
                MinHeight = Math.Min(MinHeight, heightLimit);

                // make sure our default width is below the width of the owning monitor
                Width = Math.Min(Width, widthLimit);
                // make sure our min width is below the width of the owning monitor
                MinWidth = Math.Min(MinWidth, widthLimit);
            }
            catch (Exception ex)
            {
                Log.Error("Unable to adjust window sizing to fit", ex);
            }
        }

        #region Event Handlers

        /// <summary>
        /// The close command is always allowed, so Close can always run.
        /// </summary>
        private void CloseBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            e.Handled = true;
        }

        private void CloseBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The window size is saved on every close, including closes requested by the page or by
        /// the browser.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            try
            {
                WindowSizeTracker.PersistWindowSize(this);
                _browser?.Dispose();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        #endregion

        #region Browser Configuration

        private BrowserControl CreateBrowser()
        {
            try
            {
                var browser = new BrowserControl();

                // The dialog closes whenever the browser reports it has closed.
                browser.Closed += (sender, e) =>
                {
                    try
                    {
                        Close();
                    }
                    catch (Exception ex)
                    {
                        Log.Error(ex);
                    }
                };

                // The dock panel is made visible once a load ends. The status code is not checked.
                browser.LoadEnded += (int status) =>
                {
                    try
                    {
                        dockPanelForBrowser.Visibility = Visibility.Visible;
                    }
                    catch (Exception ex)
                    {
                        Log.Error(ex);
                    }
                };

                // Key-value settings passed as they stand to LoadFromAppState.
                Dictionary<string, object> configurationParameters = new Dictionary<string, object>
                {
                    { "HIDE_STATUS_BAR", true },
                    { "TOOLBAR", "" },
                    { "APP_LOG_STAMP", "CydaDexBuilder" },
                    { "AUTHENTICATION_METHOD", "otp" },
                    { "SHARE_COMPONENT_ARGS_WITH_POPUPS", true },
                    { "MULTI_PROCESS_MODE", true },
                    { "SERVICE_NAME", "cydadex-builder-my" },
                    { "SERVICE_LOCATION", "" }
                };

                browser.LoadFromAppState(configurationParameters);

                // Handlers are registered after the load call, on the window's promise registry.
                RegisterCallbacks(browser);

                return browser;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return null;
            }
        }

        private void RegisterCallbacks(BrowserControl browser)
        {
            try
            {
                // Every function and event below is registered under the same namespace constant
                // that the page calls.
                var registry = browser.BrowserWindow.jsPromiseRegistry;

                // These two need to use Action, not JSAPIFunction.
                registry.RegisterFunction("CloseAndSendResult", CydaDexBuilderJsNamespace, CloseAndHandleResult);

                // The picker returns nothing directly. Its result reaches the page later through
                // the ReturnCellRefPickerResults event, which must be registered here so that
                // SendCellRefPickerResult can find it.
                registry.RegisterFunction("LaunchCellRefPicker", CydaDexBuilderJsNamespace, LaunchCellRefPicker);
                registry.RegisterEvent("ReturnCellRefPickerResults", CydaDexBuilderJsNamespace);

                // Registered as async because its handler blocks until the main thread has read
                // Excel.
                registry.RegisterAsyncFunction("GetCellContents", CydaDexBuilderJsNamespace, GetCellContentsAsync);
                registry.RegisterFunction("IsFeatureSupported", CydaDexBuilderJsNamespace, IsFeatureSupported);
            }
            catch (Exception ex)
            {
                Log.Error("Unable to register js callbacks", ex);
            }
        }

        #endregion

        #region Main Functionality

        private void SendCellRefPickerResult(RangeInfo result)
        {
            try
            {
                var args = JsonConvert.SerializeObject(result);
                // The RangeInfo is sent as one JSON string argument. A null result serializes as
                // "null".
                _browser.BrowserWindow.jsEventCallbackRegistry.Get("ReturnCellRefPickerResults", CydaDexBuilderJsNamespace).Execute(new object[] { args });
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private string _insertUndoEntryText;
        /// <summary>
        /// The dialog closes before the arguments are parsed. A null parse result inserts nothing.
        /// </summary>
        private void CloseAndHandleResult(Array arguments)
        {
            try
            {
                Close();
                var results = arguments.Parse<OutputData>();
                if (results == null)
                {
                    return;
                }
                // The selection is recorded before any move to the destination cell, so the helper
                // gets the user's selection from before the insert.
                DataPlacementHelper.OriginalSelection = _excelApp.Selection as Range;

                // if specified, move cursor to chosen cell first
                if (!string.IsNullOrWhiteSpace(results.DestinationCell))
                {
                    _excelApp.SelectRange(_excelApp.GetRange(results.DestinationCell));
                }
                // The undo connector is turned off whenever any formula starts a set, as
                // ContainsSet detects. For example "=CYDADEX(\"x=\"&#REF(1,2)," matches the
                // pattern, while a formula without the #REF(n,n) pair does not.
                UndoInfo undoInfo = new UndoInfo { UndoEntryText = _insertUndoEntryText, UseUndoConnector = !ContainsSet(results) };
                // The output is inserted using the recorded selection, the optional destination,
                // and the undo settings chosen above.
                DataPlacementHelper.InsertWithPrompt(results, _excelApp, _coiDirector, _owner, true, undoInfo);
            }
            catch (Exception ex)
            {
                Log.Error("Error handling results", ex);
            }
        }

        /// <summary>
        /// Returns true when at least one output formula begins with an CYDADEX call whose first
        /// argument joins a name= label to a #REF(row,col) token. The match is case-insensitive and
        /// anchored at the start of the formula. An empty Output list returns false.
        /// </summary>
        private bool ContainsSet(OutputData results)
        {
            // only worried about a single set at the moment
            var rgxSetPattern = @"^=CYDADEX\(""\w+=""&#REF\(\d+,\d+\)\,";
            // The regex is built on every call. The loop below returns at the first output whose
            // formula matches.
            var rgxSet = new Regex(rgxSetPattern, RegexOptions.Compiled | RegexOptions.IgnoreCase);

            foreach (var item in results.Output)
            {
                if (rgxSet.IsMatch(item.Formula))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The arguments are stored so that the close handler and any retry can reuse the same
        /// options.
        /// </summary>
        private void LaunchCellRefPicker(Array arguments)
        {
            try
            {
                _lastLaunchCellRefPickerArguments = arguments;
                LaunchCellRefInput input = arguments.Parse<LaunchCellRefInput>();
                // A null or unparsable input falls back to single-cell selection.
                var cellRefPicker = new CellRefPickerForm(input?.UseRangeSelection ?? false, _excelApp);

                if (!string.IsNullOrWhiteSpace(input?.Title))
                {
                    cellRefPicker.SetTitle(input.Title);
                }

                // A new form is created for each launch, so the handler is attached to each picker
                // instance separately.
                cellRefPicker.Closed += CellRefPickerClosed;
                // The builder is hidden rather than closed while the picker is open, so the same
                // instance and its browser survive. RelaunchCydaDexBuilder shows it again as a
                // modal dialog.
                Hide();
                // The picker is shown modeless, owned by Excel's window, so the user can still
                // select cells in the sheet.
                cellRefPicker.Show(new WindowWrapper((IntPtr)_excelApp.Hwnd));
            }
            catch (Exception ex)
            {
                Log.Error("Error launching cell ref picker", ex);
            }
        }

        private Array _lastLaunchCellRefPickerArguments = null;

        /// <summary>
        /// Returns true only when the address resolves and its worksheet is not the active one. An
        /// unresolved address or an exception counts as the active sheet.
        /// </summary>
        private bool IsInOtherWorksheet(string address)
        {
            try
            {
                Range selectedRange = _excelApp.SafeGetRange(address);
                return selectedRange != null && selectedRange.Worksheet != _excelApp.ActiveWorksheet;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// This handler checks the pick against the cross-sheet rule, sends the range to the page,
        /// and then brings the hidden builder back.
        /// </summary>
        private void CellRefPickerClosed(object sender, EventArgs e)
        {
            try
            {
                if (sender is CellRefPickerForm form)
                {
                    // A leading '=' is removed from the address. If the form has no address, the
                    // result is null.
                    string address = form.SelectedCellAddress?.TrimStart('=');
                    LaunchCellRefInput input = _lastLaunchCellRefPickerArguments.Parse<LaunchCellRefInput>();

                    // For a rejected pick, the handler shows a message and reopens the picker,
                    // then returns before the relaunch below, so the builder stays hidden until a
                    // valid pick is made.
                    if (!(input?.AllowCrossWorksheetReferences ?? false) && IsInOtherWorksheet(address))
                    {
                        Dispatcher.BeginInvoke(new System.Action(() =>
                        {
                            CustomDialog.ShowMessage("Please select a cell inside the active worksheet.");
                            LaunchCellRefPicker(_lastLaunchCellRefPickerArguments);
                        }));
                        return;
                    }

                    // A null address still produces a result with an empty Address and an empty
                    // Values dictionary, and that result is sent to the page.
                    var cellRefPickerResult = new RangeInfo(_excelApp, address);
                    SendCellRefPickerResult(cellRefPickerResult);
                }

                // Bring back CydaDexBuilder
                Dispatcher.BeginInvoke(new System.Action(() =>
                {
                    RelaunchCydaDexBuilder();
                }));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// The same hidden instance is shown modally again, with its browser and page state kept.
        /// </summary>
        private void RelaunchCydaDexBuilder()
        {
            try
            {
                ShowModalDialog();
            }
            catch (Exception ex)
            {
                Log.Error("Error relaunching =CydaDex Builder", ex);
            }
        }

        /// <summary>
        /// The request is posted to the main thread to read Excel, and this thread blocks until
        /// that work signals the event.
        /// </summary>
        private void GetCellContentsAsync(Array arguments, ref object result)
        {
            try
            {
                // The event is reset and the old result cleared, so a repeated call can never read
                // a stale range.
                _mre.Reset(); // reset signal in case it's been used before
                _getCellContentsResult = null; // clear result before attempting to interact with excel
                MainThread.Post(o => // process request on main thread asynchronously
                {
                    try
                    {
                        var info = arguments.Parse<RangeInfo>();
                        // A missing or blank requested address falls back to the active cell.
                        var address = info == null || string.IsNullOrWhiteSpace(info.Address)
                            ? _excelApp.ActiveCellAddress
                            : info.Address;
                        _getCellContentsResult = new RangeInfo(_excelApp, address);
                    }
                    catch (Exception ex)
                    {
                        Log.Error("Unable to get cell contents", ex);
                    }
                    finally
                    {
                        // The event is set in the finally block, so the wait below ends even if
                        // reading fails.
                        _mre.Set(); // processing complete, tell async thread to stop waiting and read result
                    }
                }, null);

                _mre.Wait();
                // If the main-thread read failed, the result is left null and is serialized as
                // "null".
                result = JsonConvert.SerializeObject(_getCellContentsResult);
            }
            catch (Exception ex)
            {
                Log.Error("Unable to coordinate getting cell contents", ex);
            }
        }

        /// <summary>
        /// Feature names are matched exactly but case-insensitively. For example,
        /// "granularlabeloptions" returns the JSON "true", and any other name returns "false".
        /// </summary>
        private readonly string[] _supportedFeatures = { "GranularLabelOptions" };
        private void IsFeatureSupported(Array arguments, ref object result)
        {
            try
            {
                var targetFeature = arguments.Parse<string>();
                var found = Array.Exists(_supportedFeatures, feature => feature.Equals(targetFeature, StringComparison.OrdinalIgnoreCase));
                result = JsonConvert.SerializeObject(found);
            }
            catch (Exception ex)
            {
                Log.Error("Unable to check if feature is supported", ex);
            }
        }

        #endregion
    }
}
