using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.BralaFen.CoiHook.Properties;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.BralaFen.CoiHook
{
    [ComVisible(true), ProgId("BralaFen.CoiHandler"), Guid("AFD28B93-BABD-40F9-ACFC-C6C85C075BB3")]
    internal partial class CoiHandler : ICoiComponent
    {
        /// <summary>
        /// Maps a COI action ID to its handler; an ID missing from this map makes the lookup in
        /// ProcessCommand throw KeyNotFoundException, which is logged and swallowed.
        /// </summary>
        private readonly Dictionary<string, Action<ICoiEvent>> _actionMap;
        private AutocompleteWindow _autocompleteWindow;
        private SettingsClient _settingsClient;
        private const string CustomStringFDSFormulas = "CustomStringFormulas";
        private const string RegularFDSFormulas = "RegularFormulas";
        private const string RealtimeFDSFormulas = "RealtimeFormulas";
        private CellRefPickerLaunchProperties _cellRefPickerLaunchProperties;
        private bool _closedBecauseOfCellRefPicker;
        private ExcelApplication _excel;

        /// <summary>
        /// CoiDirector object we can use in our handler
        /// </summary>
        public static ICoiDirectorInternal Director { get; private set; }

        public CoiHandler()
        {
            _actionMap = new Dictionary<string, Action<ICoiEvent>>
            {
                {"BralaFen.LoadApp", HandleLoadApp},
                {"BralaFen.AppDisconnect", HandleAppDisconnect},
                {"BralaFen.Launch", HandleLaunch}
            };
            // A failure to reach the settings service is only logged, so _settingsClient may stay
            // null; every later use goes through a null-conditional call.
            try
            {
                _settingsClient = new SettingsClient();
            }
            catch (Exception e)
            {
                Log.Error("Unable to connect to Atlassettings: ", e);
            }
        }

        /// <summary>
        /// Processes the COI event requests
        /// </summary>
        /// <param name="coiEvent"></param>
        public void ProcessCommand(ICoiEvent coiEvent) 
        {
            // Every handler failure is logged and swallowed here so that no exception reaches the
            // COI director across the COM boundary.
            try
            {
                _actionMap[coiEvent.ActionID]
                    .Invoke(coiEvent);
            }
            catch (InvalidOperationException e)
            {
                Log.Error("FDS Autocomplete is in an invalid state.", e);
            }
            catch (InvalidCoiEventException e)
            {
                Log.Error($"Unable to process command: {coiEvent.ActionID} because coi-event is invalid.", e);
            }
            catch (Exception e)
            {
                Log.Error($"Unable to process command: {coiEvent.ActionID}", e);
            }
        }

        #region ICoiComponent interaction
        /// <summary>
        /// This is injected by CoiDirector and can be used to interact with CoiDirector
        /// </summary>
        public ICoiDirectorInternal CoiDirectorInternal
        {
            get { return Director; }
            set
            {
                Director = value;
                // _excel is set only when the director is injected, so this setter must run before
                // any handler that touches Excel.
                _excel = new ExcelApplication(Director.Context.Application as Microsoft.Office.Interop.Excel.Application);
            }
        }
        #endregion

        private void HandleLoadApp(ICoiEvent coiEvent)
        {
            // OnStartup must be present and boxed as a bool, otherwise InvalidCoiEventException is
            // thrown before any window is created.
            var onStartup = ParseValueFromObject<bool>(ExtractFromCoiEvent(coiEvent, "OnStartup"));

            // The window is created once and reused until a disconnect; later LoadApp events only
            // retry the load, which itself does nothing once loaded or loading.
            if (_autocompleteWindow == null)
            {
                if (onStartup)
                {
                    WinApi.SetForegroundWindow(_excel.Hwnd);
                }

                _autocompleteWindow = new AutocompleteWindow(_excel); 
                _autocompleteWindow.WebAppLoadFailed += OnWebAppLoadFailed;
                _autocompleteWindow.WebAppLoadCancelled += OnWebAppLoadCancelled;
                _autocompleteWindow.Closed += OnAutocompleteWindowClosed;
            }

            _autocompleteWindow.LoadUrlIfRequired(onStartup);
        }

        private void HandleLaunch(ICoiEvent coiEvent)
        {
            if (_autocompleteWindow == null)
            {
                throw new InvalidOperationException("Autocomplete window wasn't initialized before trying to launch it.");
            }

            // Launch is allowed only when the web app is ready and Excel is in edit mode, or when
            // the previous launch closed to let the user pick a cell reference, since Excel has
            // then left edit mode.
            if (!_autocompleteWindow.IsReadyToLaunch || (!_excel.IsInEditMode && !_closedBecauseOfCellRefPicker))
            {
                // Can't launch at the moment, perhaps we are reopening from Atlas bar widget?
                return;
            }

            var caretPosition = GetCaretPositionFromCoiEvent(coiEvent);
            var fdsFormula = ExtractFdsFormulaFromCoiEvent(coiEvent);

            // On a relaunch after the cell reference picker, the formula mode chosen on the first
            // launch is kept.
            if (!_closedBecauseOfCellRefPicker)
            {
                _autocompleteWindow.SetFormulaMode(DetermineFormulaMode(fdsFormula));
            }

            _cellRefPickerLaunchProperties = new CellRefPickerLaunchProperties(caretPosition, fdsFormula);

            _autocompleteWindow.SetCellRefPickerLaunchProperties(_cellRefPickerLaunchProperties);
            // Launch blocks until the window closes; a null result means the user closed it
            // without choosing anything.
            var userInput = _autocompleteWindow.Launch(_excel.Hwnd, caretPosition); 
            // While the picker is open nothing is written to the cell; the flag lets the next
            // Launch event resume without edit mode.
            if (_autocompleteWindow.CellRefPickerWasLaunched)
            {
                _closedBecauseOfCellRefPicker = true;
            }
            else
            {
                _closedBecauseOfCellRefPicker = false;
                // Edit mode is left before writing, because the cell contents cannot be set while
                // Excel is still editing the cell.
                ExitExcelEditMode();
                if (userInput == null)
                {
                    // Close button in the autocomplete window was clicked.
                    return;
                }

                SetFormulaInCell(userInput, fdsFormula);
                // Reselecting the active cell makes the following recalc and autocolor actions
                // apply to the newly written cell.
                _excel.SelectRangeByAddress(_excel.ActiveCellAddress);

                if (IsAutocolorOnEntryEnabled())
                {
                    CoreOfficeIntegration.SubmitAction(Director, "RalroMexExcel.DMOnEntry", false);               
                }

                // If it is not FDSLIVE, recalc the sheet.
                if (string.Compare(fdsFormula, "FDSLIVE", StringComparison.InvariantCultureIgnoreCase) != 0)
                {
                    // FDSLIVE formulas are skipped here; every other supported formula is
                    // recalculated.
                    CoreOfficeIntegration.SubmitAction(Director, "LEO.RecalcSelected", false);
                }
            }
        }

        private void HandleAppDisconnect(ICoiEvent coiEvent)
        {
            if (_autocompleteWindow == null)
                return;

            // Unsubscribing Closed before Close keeps a deliberate disconnect from showing the
            // force-close message.
            _autocompleteWindow.Closed -= OnAutocompleteWindowClosed;
            _autocompleteWindow.Close();
            _autocompleteWindow.WebAppLoadFailed -= OnWebAppLoadFailed;
            _autocompleteWindow.WebAppLoadCancelled -= OnWebAppLoadCancelled;
            _autocompleteWindow = null;
        }

        /// <summary>
        /// Indicates whether the Autocolor: On Entry setting is enabled in Excel.
        /// </summary>
        private bool IsAutocolorOnEntryEnabled()
        {
            // Autocolor on entry counts as enabled only when Excel's OnEntry macro is
            // DMOnEntry_NET, compared case-insensitively.
            return String.Equals("DMOnEntry_NET", _excel.OnEntry, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Reached only when the window closes by some other path than HandleAppDisconnect, which
        /// unsubscribes first.
        /// </summary>
        private void OnAutocompleteWindowClosed(object sender, EventArgs eventArgs)
        {
            CustomDialog.ShowMessage(Resources.ErrorMsgOnForceCloseWindow);
        }

        private void OnWebAppLoadCancelled(object sender, EventArgs eventArgs)
        {
            try
            {
                // Cancelling persists the disabled setting and disables the feature, so the user
                // must re-enable it from the ribbon.
                _settingsClient?.SetValue(Constants.EnabledSettingPath,
                    Constants.EnabledSettingName, Constants.AutocompleteSettingDisabledValue);
                CoreOfficeIntegration.SubmitAction(Director, "DisableBralaFen", false);
                CustomDialog.ShowError(Resources.ErrorMsgOnUserCancel);
            }
            catch (Exception e)
            {
                Log.Error("Exception caught while handling web-app load cancellation.", e);
            }
        }

        private void OnWebAppLoadFailed(object sender, int status)
        {
            try
            {
                _settingsClient?.SetValue(Constants.EnabledSettingPath,
                    Constants.EnabledSettingName, Constants.AutocompleteSettingDisabledValue);
                CoreOfficeIntegration.SubmitAction(Director, "DisableBralaFen", false);
                // A status of 0 means the load failed before the browser returned a response, such
                // as when no URL was found.
                Log.Error($"Loading the web-app for {Constants.ProductName} failed with status code - {status}");
                CustomDialog.ShowError(Resources.ErrorMsgOnLoadFailure);
                var usage = new Dictionary<string, string>
                {
                    {"APP", Constants.ApplicationName},
                    {"Action", "WebAppNotLoaded"},
                    {"Status", status.ToString()}
                };
                Log.Usage(Constants.ProductName, usage);
            }
            catch (Exception e)
            {
                Log.Error("Exception caught while handling web-app load failure.", e);
            }
        }

        private static Point GetCaretPositionFromCoiEvent(ICoiEvent coiEvent)
        {
            // The caret coordinates arrive unscaled; both must be boxed ints or the event is
            // rejected.
            var x = ParseValueFromObject<int>(ExtractFromCoiEvent(coiEvent, "CursorPositionX"));
            var y = ParseValueFromObject<int>(ExtractFromCoiEvent(coiEvent, "CursorPositionY"));

            var retPoint = new Point(x, y);
            // If the DPI lookup fails, the unscaled coordinates are used as they are. For example,
            // (100, 50) at a scale of 1.5 becomes (150, 75), truncated toward zero.
            try
            {
                IntPtr activeWindow = IntPtr.Zero;
                OfficeWindow.GetActiveOfficeWindow(Director, out activeWindow);
                
                var scaleFactor = DpiHelper.GetDpiScaleFactors(activeWindow);
                float xInPixels = x * scaleFactor.X;
                float yInPixels = y * scaleFactor.Y;
                retPoint = new Point((int) xInPixels, (int) yInPixels);
            }
            catch (Exception e)
            {
                Log.Error("Unable to determine DPI scale factor", e);
            }
            
            return retPoint;
        }

        /// <summary>
        /// Extracts the property identified by propertyName from the provided ICoiEvent
        /// </summary>
        /// <param name="coiEvent">COI event</param>
        /// <param name="propertyName">Property to be extracted from the COI event</param>
        /// <returns>Property value. This function doesn't try to cast to any specific type.</returns>
        private static object ExtractFromCoiEvent(ICoiEvent coiEvent, string propertyName)
        {
            // This cast assumes every event also implements ICoiEvent2; otherwise
            // InvalidCastException is thrown, which ProcessCommand logs.
            if (!((ICoiEvent2)coiEvent).PropertyExists(propertyName))
            {
                throw new InvalidCoiEventException($"Property {propertyName} is missing from the coi-event");
            }

            return coiEvent.GetProperty(propertyName);
        }

        /// <summary>
        /// Extracts the FDS formula from the coi event
        /// </summary>
        /// <param name="coiEvent">COI event</param>
        /// <returns>FDS formula. It is guaranteed that this would be one of the AutoComplete FDS formulas.</returns>
        private static string ExtractFdsFormulaFromCoiEvent(ICoiEvent coiEvent)
        {
            var fdsFormula = ParseValueFromObject<string>(ExtractFromCoiEvent(coiEvent, "FDSFormula"));

            // Membership is checked case-sensitively against Constants, so a lowercase name such
            // as "fds" is rejected.
            if (!Constants.AutoCompleteFdsFormulas[RegularFDSFormulas].Contains(fdsFormula) &&
                !Constants.AutoCompleteFdsFormulas[CustomStringFDSFormulas].Contains(fdsFormula) &&
                !Constants.AutoCompleteFdsFormulas[RealtimeFDSFormulas].Contains(fdsFormula))
            {
                // This FDS Formula is not supported on AutoComplete, raise an exception
                throw new InvalidCoiEventException($"'{fdsFormula}' is not a supported AutoComplete FDS formula.");
            }

            return fdsFormula;
        }

        private void SetFormulaInCell(UserInput userInput, string belrevoFormula)
        {
            var strCustomString = string.Empty;

            // Only FDSC and FDSRC take a leading custom string argument; a null custom string is
            // written as an empty quoted string.
            if (Constants.AutoCompleteFdsFormulas[CustomStringFDSFormulas].Contains(belrevoFormula))
            {
                strCustomString = (userInput.CustomString == null) ? "\"\"," : $"\"{userInput.CustomString}\",";
            }

            // A cell reference ticker is written without quotes so Excel resolves it. For example,
            // with FDS, ticker AAPL and request P_PRICE the result is =FDS("AAPL","P_PRICE").
            // Custom string, ticker and request are inserted without escaping embedded quotes.
            var formula = $"={belrevoFormula}({strCustomString}" + (userInput.IsTickerACellRef
                              ? $"{userInput.Ticker},\"{userInput.Request}\")"
                              : $"\"{userInput.Ticker}\",\"{userInput.Request}\")");

            // responsiblity of ensuring that there is a valid cell selected lies on the caller.
            _excel.SetCellContents(formula, _excel.ActiveCellAddress);
        }

        /// <summary>
        /// If the incoming request is "FDSLIVE", Excel moves us from the non-edit mode to edit mode, because when coi event is sent
        /// we are already in edit mode (due to the pseudo call out). The only way to work aroud this is to exit edit mode.
        /// 
        /// As of 0.54.1 we were waking up the Excel application and then sending the ESC key. Sending SendKeys while Excel is
        /// coming back from the sleep state results in unpredictable behaviour. Because:
        ///     - calling windows.activate on Excel would result in Excel window and another BelreVo window to become top most.
        ///     Thus, instead of sending SendKeys with ESC directly to Excel, we should send it to the parent window
        ///     - It takes few milliseconds for Excel to come back from the sleep state. By the time coi-event is received by the hook,
        ///     we are in pseudo-edit mode. This can result in ESC triggering the Esc key binding in Excel.
        /// </summary>
        private static void ExitExcelEditMode()
        {
            // SendWait blocks until Excel has processed each key, so the order ESC, TAB, Shift+TAB
            // is kept.
            SendKeys.SendWait("{ESC}");

            // Enter into full editing mode from pseudo-edit mode after the ESC has been handled.
            SendKeys.SendWait("{TAB}");
            SendKeys.SendWait("+{TAB}");
        }

        private static T ParseValueFromObject<T>(object rawValue)
        {
            // A pattern match rather than a conversion, so a boxed long never matches int and null
            // never matches any type.
            if (rawValue is T castedValue)
            {
                return castedValue;
            }

            throw new InvalidCoiEventException(
                $"Exception unable to cast {rawValue} to {typeof(T)}");
        }

        /// <summary>
        /// Realtime is checked before custom string; a formula in neither list gets STANDARD.
        /// </summary>
        private static FormulaMode DetermineFormulaMode(string fdsFormula)
        {
            var formulaMode = FormulaMode.STANDARD;
            if(Constants.AutoCompleteFdsFormulas[RealtimeFDSFormulas].Contains(fdsFormula))
            {
                formulaMode = FormulaMode.REALTIME;
            }
            else if (Constants.AutoCompleteFdsFormulas[CustomStringFDSFormulas].Contains(fdsFormula))
            {
                formulaMode = FormulaMode.CUSTOM_NA;
            }
            return formulaMode;
        }
    }
}
