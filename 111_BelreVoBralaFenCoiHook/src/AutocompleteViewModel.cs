/*
 * Connects the typeahead web page, hosted in a browser control, to Excel. The constructor
 * registers named callbacks in the "ALVATEC.Office.Typeahead" namespace. Through them the page
 * stores user input, hides or resizes the window, opens the cell-reference picker and asks for
 * cell values. Answers go back to the page as the three registered events, all sent through
 * SendResultToJs. Opening the picker hides the window and leaves Excel's edit mode. Closing it
 * sends the chosen address to the page and reopens typeahead in Excel, using launch properties
 * that must be set through SetCellRefPickerLaunchProperties before the picker closes.
 */
using BelreVo.Interop.Browser;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OfficeBrowserControlWrapper;
using System;
using System.Windows;

namespace BelreVo.BralaFen.CoiHook
{
    public partial class AutocompleteViewModel : ViewModelBase
    {
        /// <summary>
        /// Loads the page. Its state backs IsReadyToLaunch, the two load events forward to it, and
        /// OnDispose disposes it.
        /// </summary>
        private readonly IWebAppLoader _webAppLoader;
        /// <summary>
        /// Starting height until the page sends its first ResizeWindow call.
        /// </summary>
        private double _windowHeight = 25;
        /// <summary>
        /// Starts collapsed. HideWindow and LaunchCellRefPicker set it back to Collapsed; nothing
        /// in this class makes it visible.
        /// </summary>
        private Visibility _windowVisibility = Visibility.Collapsed;
        private double _windowWidth;
        private readonly IOfficeBrowserControlWrapper _browserControl;
        private readonly ExcelApplication _excel;
        /// <summary>
        /// Stays null until SetCellRefPickerLaunchProperties is called. Only
        /// RelaunchTypeaheadInExcel reads it, and a null value makes that relaunch throw;
        /// CloseCellRefPicker catches and logs the exception.
        /// </summary>
        private CellRefPickerLaunchProperties _cellRefPickerLaunchProperties;

        /// <summary>
        /// Set to true once the picker is shown and back to false when it closes.
        /// </summary>
        public bool CellRefPickerWasLaunched { get; set; }

        /// <summary>
        /// Cleared by ResetUserInput and replaced by each successful store callback. A callback
        /// that fails validation leaves the previous value in place.
        /// </summary>
        public UserInput InputFromUser { get; private set; }

        public bool IsReadyToLaunch => _webAppLoader.HasAppLoaded;

        /// <summary>
        /// Subscriptions go straight to the loader, so this class keeps no handler list of its own.
        /// </summary>
        public event EventHandler<int> WebAppLoadFailed
        {
            add { _webAppLoader.WebAppLoadFailed += value; }
            remove { _webAppLoader.WebAppLoadFailed -= value; }
        }

        public event EventHandler WebAppLoadCancelled
        {
            add { _webAppLoader.WebAppLoadCancelled += value; }
            remove { _webAppLoader.WebAppLoadCancelled -= value; }
        }

        /// <summary>
        /// Each setter raises PropertyChanged on every assignment, even when the value is the same.
        /// </summary>
        public double WindowHeight
        {
            get => _windowHeight;
            set
            {
                _windowHeight = value;
                OnPropertyChanged(nameof(WindowHeight));
            }
        }

        public double WindowWidth
        {
            get => _windowWidth;
            set
            {
                _windowWidth = value;
                OnPropertyChanged(nameof(WindowWidth));
            }
        }

        public Visibility WindowVisibility
        {
            get => _windowVisibility;
            set
            {
                _windowVisibility = value;
                OnPropertyChanged(nameof(WindowVisibility));
            }
        }

        /// <summary>
        /// Creates a WebAppLoader over the same wrapper, so loading and the callbacks use one
        /// browser.
        /// </summary>
        public AutocompleteViewModel(IOfficeBrowserControlWrapper browserControlWrapper, ExcelApplication excel)
            : this(browserControlWrapper, new WebAppLoader(browserControlWrapper), excel)
        {
        }

        /// <summary>
        /// Each null argument throws NullReferenceException naming what is missing. Callbacks are
        /// registered last, once every field they use has been assigned.
        /// </summary>
        internal AutocompleteViewModel(IOfficeBrowserControlWrapper browserControlWrapper, IWebAppLoader webAppLoader, ExcelApplication excel)
        {
            _excel = excel ?? throw new NullReferenceException("AutocompleteViewModel cannot be created because the ExcelApplication is null.");
            _webAppLoader = webAppLoader ?? throw new NullReferenceException("AutocompleteViewModel cannot be created because webAppLoader is null.");
            _browserControl = browserControlWrapper ?? throw new NullReferenceException("AutocompleteViewModel cannot be created because the browserControl wrapper is null.");
            RegisterJsCallbacks(_browserControl);
        }

        public void SetCellRefPickerLaunchProperties(CellRefPickerLaunchProperties cellRefPickerLaunchProperties)
        {
            _cellRefPickerLaunchProperties = cellRefPickerLaunchProperties;
        }

        public void LoadUrlIfRequired(bool isThisOnStartup)
        {
            _webAppLoader.LoadUrlIfRequired(isThisOnStartup);
        }

        public void ResetUserInput()
        {
            InputFromUser = null;
        }

        /// <summary>
        /// Registers six functions the page can call and three events this class fires. The event
        /// names match the ones passed to SendResultToJs by SendFormulaModeToJS,
        /// SendCellRefStringToJs and SendCellReferencesToJs.
        /// </summary>
        private void RegisterJsCallbacks(IOfficeBrowserControlWrapper browserControlWrapper)
        {
            browserControlWrapper.RegisterJsFunction("StoreUserInput", "ALVATEC.Office.Typeahead", StoreUserInput);
            browserControlWrapper.RegisterJsFunction("StoreFormattedUserInput", "ALVATEC.Office.Typeahead", StoreFormattedUserInput);
            browserControlWrapper.RegisterJsFunction("HideWindow", "ALVATEC.Office.Typeahead", HideWindow);
            browserControlWrapper.RegisterJsFunction("ResizeWindow", "ALVATEC.Office.Typeahead", ResizeWindow);
            browserControlWrapper.RegisterJsFunction("LaunchCellRefPicker", "ALVATEC.Office.Typeahead", LaunchCellRefPicker);
            browserControlWrapper.RegisterJsFunction("GetReferenceValues", "ALVATEC.Office.Typeahead", GetReferenceValues);
            browserControlWrapper.RegisterJsEvent("SetFormulaMode", "ALVATEC.Office.Typeahead");
            browserControlWrapper.RegisterJsEvent("SendAddress", "ALVATEC.Office.Typeahead");
            browserControlWrapper.RegisterJsEvent("SendReferenceValues", "ALVATEC.Office.Typeahead");
        }

        /// <summary>
        /// The window is hidden and edit mode left before the picker is shown over Excel's window.
        /// The flag is set only if Show returns without throwing. Exceptions are logged, not
        /// rethrown to the page.
        /// </summary>
        private void LaunchCellRefPicker(Array arguments)
        {
            try
            {
                WindowVisibility = Visibility.Collapsed;
                ExitExcelEditMode();
                var cellRefPicker = new AutocompleteCellRefPicker(_excel);
                cellRefPicker.Closed += CloseCellRefPicker;
                cellRefPicker.Show(new ExcelWindow(_excel.Hwnd));
                CellRefPickerWasLaunched = true;
            }
            catch (Exception e)
            {
                Log.Error("Exception thrown when launching Cell Ref Picker", e);
            }
        }

        /// <summary>
        /// Acts only when the sender is the picker. A blank selection skips sending an address, but
        /// the handler is still detached, the picker closed, the flag cleared and typeahead
        /// reopened.
        /// </summary>
        private void CloseCellRefPicker(object sender, EventArgs e)
        {
            try
            {
                if (sender is AutocompleteCellRefPicker cellRefPicker)
                {
                    if (string.IsNullOrWhiteSpace(cellRefPicker.SelectionResult) == false)
                    {
                        var address = cellRefPicker.SelectionResult;
                        address = FormatCellRefPickerSelection(cellRefPicker.SelectionResult, _excel.ActiveWorkbookName, _excel.ActiveWorksheetName);
                        SendCellRefStringToJs(address);
                    }

                    // The handler is detached before Close, so a Closed event raised by Close
                    // cannot run this handler a second time.
                    cellRefPicker.Closed -= CloseCellRefPicker;
                    cellRefPicker.Close();
                    CellRefPickerWasLaunched = false;

                    RelaunchTypeaheadInExcel();
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception thrown when closing Cell Ref Picker", ex);
            }
        }

        /// <summary>
        /// Also registered as a page callback. The first argument holds the addresses; each is
        /// mapped to its cell value and sent back as SendReferenceValues. Any failure is logged.
        /// </summary>
        public void GetReferenceValues(Array input)
        {
            try
            {
                var result = GetReferenceJSObject(input);
                SendCellReferencesToJs(result);
            }
            catch (Exception e)
            {
                Log.Error("Unable to get reference values from Excel.", e);
            }
        }

        /// <summary>
        /// Unlike the other senders, this one rethrows after logging;
        /// AutocompleteWindow.SetFormulaMode catches the exception.
        /// </summary>
        public void SendFormulaModeToJS(FormulaMode formulaMode)
        {
            var result = new JavaScriptObjectClass();
            result.SetValue("formulaMode", formulaMode.ToString());
            try
            {
                SendResultToJs("SetFormulaMode", result);
            }
            catch (Exception e)
            {
                Log.Error("Exception thrown when sending formula mode to JS", e);
                throw;
            }
        }

        /// <summary>
        /// Element 0 must be an object[]. If it is not, the cast gives null and the foreach throws;
        /// GetReferenceValues catches that. Keys are the address strings as received, e.g.
        /// ["A1","B2"] gives {A1: value, B2: value}. An address that fails is logged and left out,
        /// so the result can hold fewer keys.
        /// </summary>
        private JavaScriptObject GetReferenceJSObject(Array input)
        {
            var addresses = input.GetValue(0) as object[];
            JavaScriptObject result = new JavaScriptObjectClass();
            foreach (object o in addresses) //loop through each address get the value, add to JSO
            {
                try
                {
                    var address = o.ToString();
                    var range = _excel.SafeGetRange(address);
                    var valueInCell = _excel.CellValue(range);
                    result.SetValue(address, valueInCell);
                }
                catch (Exception e)
                {
                    Log.Error("Unable to get reference values from Address " + o.ToString()+ ".", e);
                }
            }
            return result;
        }

        /// <summary>
        /// ESC cancels the cell edit. TAB then Shift+TAB moves the selection one cell right and
        /// back again. SendWait blocks until each key has been processed.
        /// </summary>
        private static void ExitExcelEditMode()
        {
            System.Windows.Forms.SendKeys.SendWait("{ESC}");
            System.Windows.Forms.SendKeys.SendWait("{TAB}");
            System.Windows.Forms.SendKeys.SendWait("+{TAB}");
        }

        /// <summary>
        /// Removes the sheet prefix when it names the active workbook and sheet, quoted or not. For
        /// other sheets it removes only the bracketed workbook name, then adds "=". Example: "'[My
        /// Book.xlsx]Data 1'!$B$2" with workbook "My Book.xlsx" and sheet "Data 1" gives "=$B$2".
        /// "'[My Book.xlsx]Other'!$C$3" gives "='Other'!$C$3". A null selection throws, which is
        /// why the caller checks for blank first.
        /// </summary>
        public static string FormatCellRefPickerSelection(string selection, string activeWorkbookName, string activeWorksheetName)
        {
            var quote = selection.StartsWith("'") ? "'" : "";
            selection = selection.Replace(quote + "[" + activeWorkbookName + "]" + activeWorksheetName + quote + "!", "").Replace("[" + activeWorkbookName + "]", "");
            return "=" + selection;
        }

        /// <summary>
        /// True if any Ctrl, Shift or Alt key is held down at the moment of the call.
        /// </summary>
        private bool ShouldOpenWithCoiEvent()
        {
            return
                System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftCtrl)
                || System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightCtrl)
                || System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftShift)
                || System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightShift)
                || System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftAlt)
                || System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightAlt);
        }

        /// <summary>
        /// Excel is brought to the front first, so the posted event or the typed keys reach it.
        /// With a modifier held, a "BralaFen.Launch" event is posted carrying the caret position
        /// and the formula. Otherwise the formula is typed: for "FX" the keys give "=FX(". The
        /// braces around "(" are needed because SendKeys treats a bare parenthesis as a grouping
        /// sign.
        /// </summary>
        private void RelaunchTypeaheadInExcel()
        {
            WinApi.SetForegroundWindow(_excel.Hwnd);
            if (ShouldOpenWithCoiEvent())
            {
                ICoiEvent coi = new BelreVo.Interop.CoiEvent.CoiEventImplClass() as ICoiEvent;
                coi.ActionID = "BralaFen.Launch";
                coi.SetProperty("CursorPositionX", _cellRefPickerLaunchProperties.CaretPosition.X);
                coi.SetProperty("CursorPositionY", _cellRefPickerLaunchProperties.CaretPosition.Y);
                coi.SetProperty("FDSFormula", _cellRefPickerLaunchProperties.AlvatecFormula);
                CoiHandler.Director.PostCoiEvent(coi);
            }
            else
            {
                System.Windows.Forms.SendKeys.SendWait("=");
                System.Windows.Forms.SendKeys.SendWait(_cellRefPickerLaunchProperties.AlvatecFormula);
                System.Windows.Forms.SendKeys.SendWait("{(}");
            }
        }

        /// <summary>
        /// Height and width are set only after both parse and validate. Bad data is logged and the
        /// current size is kept.
        /// </summary>
        private void ResizeWindow(Array arguments)
        {
            try
            {
                var resizeData = new WindowResizeData(arguments);
                WindowHeight = resizeData.Height;
                WindowWidth = resizeData.Width;
            }
            catch (ArgumentNullException e)
            {
                Log.Error("Unable to store user-input, as null argument was received from the browser.", e);
            }
            catch (InvalidBrowserDataException e)
            {
                Log.Error("Unable to resize window as the resize parameters received from browser are invalid.", e);
            }
        }

        /// <summary>
        /// Example: say "hi" becomes say ""hi"".
        /// </summary>
        private void StoreUserInput(Array arguments)
        {
            StoreUserInputImpl(arguments);
            // Newer usage for storing user input, where we do not escape the user input in the typeahead window 
            // first, but do the escaping here
            InputFromUser?.EscapeRequestDoubleQuotes();
        }

        /// <summary>
        /// The request is kept exactly as received.
        /// </summary>
        private void StoreFormattedUserInput(Array arguments)
        {
            StoreUserInputImpl(arguments);            
        }

        /// <summary>
        /// Only the two validation exceptions are caught here; any other exception from UserInput
        /// reaches the caller.
        /// </summary>
        private void StoreUserInputImpl(Array arguments)
        {
            try
            {
                InputFromUser = new UserInput(arguments);
            }
            catch (ArgumentNullException e)
            {
                Log.Error("Unable to store user-input, as null argument was received from the browser.", e);
            }
            catch (InvalidBrowserDataException e)
            {
                Log.Error("Unable to store user-input from the browser as it is invalid.", e);
            }
        }

        /// <summary>
        /// The arguments are ignored.
        /// </summary>
        private void HideWindow(Array arguments)
        {
            WindowVisibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Looks up the named page method on every call and runs it asynchronously, with the object
        /// as its only argument, so no result is awaited. A null object throws
        /// ArgumentNullException; the callers in this class catch it.
        /// </summary>
        private void SendResultToJs(string returnMethod, JavaScriptObject returnObject)
        {
            if (returnObject == null)
            {
                throw new ArgumentNullException("JavaScript Object passed in for " + returnMethod + " is null.");
            }

            var js = _browserControl.GetJsMethod(returnMethod, "ALVATEC.Office.Typeahead");
            js.AsyncExecute(new object[] { returnObject });
        }

        /// <summary>
        /// The payload is {address, succeeded: true}. Failures are logged and not passed on.
        /// </summary>
        private void SendCellRefStringToJs(string address)
        {
            var returnObject = new JavaScriptObjectClass();
            returnObject.SetValue("address", address);
            returnObject.SetValue("succeeded", true);
            try
            {
                SendResultToJs("SendAddress", returnObject);
            }
            catch (Exception ex)
            {
                Log.Error("Exception thrown when sending address from CellRefPicker to JS", ex);
            }
        }

        /// <summary>
        /// The payload is {references, succeeded: true}. The references object is passed through
        /// unchanged.
        /// </summary>
        private void SendCellReferencesToJs(object referenceObjects)
        {
            var returnObject = new JavaScriptObjectClass();
            returnObject.SetValue("references", referenceObjects);
            returnObject.SetValue("succeeded", true);
            try
            {
                SendResultToJs("SendReferenceValues", returnObject);
            }
            catch (Exception e)
            {
                Log.Error("Exception thrown when sending references to JS.", e);
            }
        }

        /// <summary>
        /// Only the loader is disposed here. The browser wrapper is not disposed.
        /// </summary>
        protected override void OnDispose()
        {
            _webAppLoader.Dispose();
        }
    }
}
