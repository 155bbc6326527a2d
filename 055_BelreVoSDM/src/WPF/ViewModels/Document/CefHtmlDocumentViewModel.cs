/*
 * Shows an HTML document in a Chromium-based browser control and drives table navigation,
 * selection and link lookup through one JavaScript bridge function. Every page operation, such as
 * finding the next table or reading the selection, becomes a call to DispatchToJSApiClass or
 * DispatchToJSApiStruct. Each of these looks up the JS function registered under a fixed event
 * name and namespace, runs it with an operation name and an optional JSON argument, and blocks
 * until the callback returns. Mode changes store their outcome in the base class's
 * CurrentNavigationMode and SelectedText, which key handling and copy/cut read later. Sending a
 * source goes through the CefHtmlExportingController created when the viewer is bound.
 */
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Controls.Document;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using Newtonsoft.Json;
using SDMUtilities.Models;
using SDMUtilities.Properties;
using SDMUtilities.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;
using Clipboard = System.Windows.Forms.Clipboard;
using Logger = EvtaTra.Utilities.Logger;

namespace BelreVo.SDM.WPF.ViewModels.Document
{
    public class CefHtmlDocumentViewModel : DocumentViewModel
    {
        /// <summary>
        /// The cast yields null when the bound viewer is not a CefHtmlDocumentViewer, so every
        /// member that dereferences this needs an HTML viewer to be bound.
        /// </summary>
        private CefHtmlDocumentViewer HtmlDocumentViewer
        {
            get { return DocumentViewer as CefHtmlDocumentViewer; }
        }
        private BelreVo.Platform.Browser.BrowserControl BrowserControl
        {
            get { return HtmlDocumentViewer?.BrowserControl; }
        }



        /// <summary>
        /// The dispatch helpers pass the event name and namespace below as a pair to the browser
        /// window's jsEventCallbackRegistry Exists and Get calls.
        /// </summary>
        public const string SdmBrowserNamespace = "FDS.promise.SDM";
        public const string UniqueSdmBrowserEvent = "DispatchToJs";
        public const string UniqueSdmBrowserFunction = "dispatchToDotNet";

        #region IDocumentHandler

        public override ContextMenuViewModel ContextMenuViewModel
        {
            get { return null; }
        }

        public override bool SupportsLinking
        {
            get { return true; }
        }

        public override bool IsAnyTextRangeSelected
        {
            get
            { 
                return !string.IsNullOrWhiteSpace(SelectedText); 
            }
        }

        /// <summary>
        /// Link navigation needs a bound viewer and a browser control that has finished loading; if
        /// any one of the three is missing, this reports false.
        /// </summary>
        protected override bool IsReadyForNavigatingLinks
        {
            get
            {
                return DocumentViewer != null && BrowserControl != null && BrowserControl.IsLoaded;
            }
        }

        public override bool IsInInputMode
        {
            get { return false; }
        }

        #endregion

        #region JS-NET-Apis

        /// <summary>
        /// Returns whatever the JS "getSelection" operation gives back as a string.
        /// GuessCultureUnderTableMode parses it as a JSON array of rows of cells.
        /// </summary>
        public string GetHtmlSelection
        {
            get { return DispatchToJSApiClass<string>("getSelection"); }
        }
        
        /// <summary>
        /// Sends the mode and position as nested tuples, which Json.NET serializes with Item1/Item2
        /// names. For example, mode "x" with row 2 and column 3 gives
        /// {"Item1":"x","Item2":{"Item1":2,"Item2":3}}. Row and column default to -1 when not
        /// given.
        /// </summary>
        public string GetSourceLink(string navigationMode, int row = -1, int column = -1)
        {
            var range = new Tuple<int, int>(row, column);
            var jsonString = JsonConvert.SerializeObject(new Tuple<string, Tuple<int, int>>(navigationMode, range));
            return DispatchToJSApiClass<string>("createSource", jsonString);
        }

        /// <summary>
        /// Runs one named operation on the page and returns its result as a reference type. It
        /// returns null when the bridge function is not registered, when the JS side reports an
        /// error, or when the returned value is not a T. BrowserControl is used without a null
        /// check, so a browser must be bound before this is called.
        /// </summary>
        private T DispatchToJSApiClass<T>(string functionName, string functionArgument = null) where T : class
        {
            T result = null;

            if (!BrowserControl.BrowserWindow.jsEventCallbackRegistry.Exists(UniqueSdmBrowserEvent, SdmBrowserNamespace))
            {
                return null;
            }

            var jsFunction = BrowserControl.BrowserWindow.jsEventCallbackRegistry.Get(UniqueSdmBrowserEvent, SdmBrowserNamespace);
            result = null;
            var callback = new Platform.Browser.ReturnValueCallback();
            // The "as" cast turns a value of another type into null instead of throwing.
            callback.OnSuccessEvent += value => { result = value as T; };  // Success
            callback.OnErrorEvent += message =>
            {
                // Failure
                Logger.LogError("Error executing DispatchToJs callback: " + message);
            };

            var sw = Stopwatch.StartNew();

            try
            {
                // The JS function always receives a two-element array: the operation name, then
                // the argument, which may be null.
                jsFunction.AsyncExecuteWithReturnValue(new object[] { functionName, functionArgument }, callback);
            }
            catch (Exception e)
            {
                Logger.LogError("AsyncExecuteWithReturnValue failed", e);
            }

            // The call is asynchronous, so the method waits on the callback before reading result.
            // Because of this wait, callers get the value set by the success handler, not the
            // initial null.
            callback.Wait();
            sw.Stop();
            Logger.LogInfo($"JS execution of function {functionName} {functionArgument ?? ""} took {sw.ElapsedMilliseconds}ms");

            return result;
        }

        /// <summary>
        /// Same protocol as DispatchToJSApiClass, but for value types. The result is kept in a
        /// nullable so that "no value" can be told apart until the end. There, default(T) is
        /// returned for a missing bridge, an error or a value of the wrong type; for bool this is
        /// false, which the table methods read as "no table found".
        /// </summary>
        private T DispatchToJSApiStruct<T>(string functionName, string functionArgument = null) where T : struct
        {
            T? temp = default(T?);

            if (!BrowserControl.BrowserWindow.jsEventCallbackRegistry.Exists(UniqueSdmBrowserEvent, SdmBrowserNamespace))
            {
                return default(T);
            }

            var jsFunction = BrowserControl.BrowserWindow.jsEventCallbackRegistry.Get(UniqueSdmBrowserEvent, SdmBrowserNamespace);
            temp = default(T);
            var callback = new Platform.Browser.ReturnValueCallback();
            // "value as T?" gives null unless the boxed value is exactly a T. For example, a boxed
            // bool true becomes true, while a boxed int 1 becomes null and ends as default(T).
            callback.OnSuccessEvent += value => temp = value as T?;  // Success
            callback.OnErrorEvent += message =>
            {
                // Failure
                Logger.LogError("Error executing DispatchToJs callback: " + message);
            };

            var sw = Stopwatch.StartNew();

            try
            {
                jsFunction.AsyncExecuteWithReturnValue(new object[] { functionName, functionArgument }, callback);
            }
            catch (Exception e)
            {
                Logger.LogError("AsyncExecuteWithReturnValue failed", e);
            }

            callback.Wait();
            sw.Stop();
            Logger.LogInfo($"JS execution of function {functionName} {functionArgument ?? ""} took {sw.ElapsedMilliseconds}ms");

            return temp ?? default(T);
        }
        #endregion

        public CefHtmlDocumentViewModel(SdmWindowViewModel sdmWindowViewModel, IDocumentDefinition documentDefinition)
            : base(sdmWindowViewModel, documentDefinition)
        {
        }

        /// <summary>
        /// The base call runs first because it sets DocumentViewer, which the KeyDown subscription
        /// on the next line dereferences.
        /// </summary>
        public override void BindToDocumentViewer(DocumentViewer viewer)
        {
            base.BindToDocumentViewer(viewer);
            DocumentViewer.KeyDown += new KeyEventHandler(OnKeyDown);
            // The exporting controller keeps a reference to this view model, and SendSourceImpl
            // depends on it, so sending a source only works after binding.
            ExportingController = new CefHtmlExportingController(SdmWindowViewModel, this);
        }

        private void OnKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            KeyDownHandler.HandleKeyEvent(e);
        }

        protected override void UnhookEvents()
        {
        }

        #region Event handling

        /// <summary>
        /// When the HTML content cannot be obtained, this swaps the whole document for a PDF view
        /// model on the same URL. A disposed instance is left alone so it does not replace itself
        /// in the window.
        /// </summary>
        private void HtmlDocumentViewerOnFailedToObtainUnderlyingDocument(object sender, EventArgs eventArgs)
        {
            try
            {
                if (IsDisposed)
                {
                    return;
                }

                SdmWindowViewModel.ReplaceDocument(this, new PdfiumDocumentViewModel(SdmWindowViewModel, DocumentDefinition.Url));
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        private void HtmlDocumentViewerOnNavigationFinished(object sender, EventArgs eventArgs)
        {
            try
            {
                OnWorkloadFinished();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Finishes the current workload first, so progress state ends before this document is
        /// replaced by a view model built for the PDF target.
        /// </summary>
        private void HtmlDocumentViewerOnNavigatingToPdfDoc(System.Windows.Forms.WebBrowser sender, string parameter)
        {
            try
            {
                OnWorkloadFinished();

                Logger.LogDebug("Replacing current HTML document with PDF document targetting: " + parameter, null, 3, "t:\\source\\ralromex\\SourceDocumentManager\\WPF\\ViewModels\\Document\\CefHtmlDocumentViewModel.cs", 270, "HtmlDocumentViewerOnNavigatingToPdfDoc");

                SdmWindowViewModel.ReplaceDocument(this, DocumentViewModel.CreateDocumentViewModel(parameter, SdmWindowViewModel, true ));
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Instead of opening a new window, the requested URL is navigated in the main SDM window.
        /// </summary>
        private void HtmlDocumentViewerOnNewWindowRequested(System.Windows.Forms.WebBrowser sender, string parameter)
        {
            try
            {
                OnWorkloadFinished();

                SdmWindowViewModel.NavigateToUrl(parameter);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Usage is logged only when SendSource reports that the source was actually processed.
        /// </summary>
        public void HandleDoubleClickEvent()
        {
            try
            {
                if (SendSource())
                {
                    UsageLogger.Log(SdmUsageEvent.HtmlDocumentDrivenByDoubleClick);
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to handle document double click event.", e);
            }
        }

        public override bool HandleEscKeyEvent()
        {
            try
            {
                return true;
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }

        public override bool HandleEnterKeyEvent()
        {
            try
            {
                var processed = SendSource();
                if (processed)
                {
                    UsageLogger.Log(SdmUsageEvent.HtmlDocumentDrivenByEnterKey);
                }
                return processed;
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }

        /// <summary>
        /// Ctrl+Enter sends the source with allTheWay set to true and, unlike Enter, logs no usage
        /// event.
        /// </summary>
        public override bool HandleCtrlEnterKeyEvent()
        {
            try
            {
                return SendSource(true);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }

        protected override void ViewerOnDocumentChanged(LinkDocumentType type, Uri url, string title)
        {
            try
            {
                base.ViewerOnDocumentChanged(type, url, title);

                // Asks WPF to re-run CanExecute on its commands so that command states match the
                // newly loaded document.
                CommandManager.InvalidateRequerySuggested();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Up and Down move between tables only in table mode; in free-text mode and other modes
        /// they do nothing. Every key that reaches the switch is then marked handled and focus
        /// returns to the viewer, so the browser never also processes it.
        /// </summary>
        protected override void HandleArrowKeyNavigate(KeyEventArgs e, bool isCtrlDown)
        {
            try
            {
                if (e.Handled)
                {
                    return;
                }

                AppEnvironment.LogKeyboardDebuggingMessage("HTMLDocumentViewModel is handling keyboard navigation event.");

                switch (e.KeyCode)
                {
                    case System.Windows.Forms.Keys.Up:

                        if (CurrentNavigationMode == NavigationMode.TableMode)
                        {
                            PreviousTable();
                        }

                        break;
                    case System.Windows.Forms.Keys.Down:

                        switch (CurrentNavigationMode)
                        {
                            case NavigationMode.FreeTextMode:
                                break;
                            case NavigationMode.TableMode:
                                NextTable();
                                break;
                        }

                        break;
                    default:
                        using (AppEnvironment.Instance.ShowAsyncProgressBar()) { }
                        break;
                }

                e.Handled = true;

                FocusOnDocumentViewer();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        #endregion

        #region DocumentViewModel

        protected override bool EnterColumnModeImpl()
        {
            return false;
        }

        protected override bool EnterRowModeImpl()
        {
            return false;
        }

        /// <summary>
        /// The JSON argument is a tuple of the two-or-more-rows flag and a keyword list; the list
        /// is empty unless keyword search is enabled. For example, with the flag on and keyword
        /// search off it is {"Item1":true,"Item2":[]}. A false result, including a failed bridge
        /// call, shows the no-table message instead of raising a selection change.
        /// </summary>
        public override void NextTableImpl()
        {
            var jsonString = JsonConvert.SerializeObject(
            new Tuple<bool, System.Collections.ObjectModel.ObservableCollection<string>>(
                Settings.ShouldOnlySearchTableWithTwoOrMoreRows,
                Settings.ShouldSearchTableWithKeywords ? Settings.TableSearchKeywords : new System.Collections.ObjectModel.ObservableCollection<string>()
            ));
            CanNavigateToNextElement = DispatchToJSApiStruct<bool>("nextTable", jsonString);
            if (CanNavigateToNextElement)
            {
                OnDocumentSelectionChanged();
            }
            else
            {
                AppEnvironment.Instance.ShowMessage(Resource.NoTableFoundMessage);
            }

            FocusOnDocumentViewer();
        }

        /// <summary>
        /// Mirrors NextTableImpl with the "previousTable" operation and the same filter argument.
        /// It updates CanNavigateToPreviousElement and shows a different message when nothing is
        /// found.
        /// </summary>
        public override void PreviousTableImpl()
        {
            var jsonString = JsonConvert.SerializeObject(new Tuple<bool, System.Collections.ObjectModel.ObservableCollection<string>>(
                Settings.ShouldOnlySearchTableWithTwoOrMoreRows, 
                Settings.ShouldSearchTableWithKeywords ? Settings.TableSearchKeywords : new System.Collections.ObjectModel.ObservableCollection<string>()));
                  
            CanNavigateToPreviousElement = DispatchToJSApiStruct<bool>("previousTable", jsonString);
            if (CanNavigateToPreviousElement)
            {
                OnDocumentSelectionChanged();
            }
            else
            {
                AppEnvironment.Instance.ShowMessage(Resource.NoAdditionalTableFoundMessage);
            }

            FocusOnDocumentViewer();
        }

        /// <summary>
        /// The viewer window is brought to the foreground first, because SendKeys sends Ctrl+V to
        /// whichever window is active.
        /// </summary>
        public override void Paste()
        {
            try
            {
                Lib.Models.Import.SetForegroundWindow(HtmlDocumentViewer.Handle);

                System.Windows.Forms.SendKeys.Send("^v");

                UsageLogger.Log("HtmlPaste", SdmUsageSource.TextContextMenu);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to paste text", e);
            }
        }

        /// <summary>
        /// Cut only proceeds with a non-blank SelectedText, then sends Ctrl+X to the foreground
        /// browser window in the same way as Paste.
        /// </summary>
        public override void Cut()
        {
            try
            {
                if (!IsAnyTextRangeSelected)
                {
                    return;
                }

                Lib.Models.Import.SetForegroundWindow(HtmlDocumentViewer.Handle);

                System.Windows.Forms.SendKeys.Send("^x");

                UsageLogger.Log("HtmlViewSource", SdmUsageSource.TextContextMenu);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to cut selected text", e);
            }
        }

        /// <summary>
        /// Unlike Cut and Paste, copying does not go through the browser; it writes the view
        /// model's SelectedText straight to the Windows Forms clipboard.
        /// </summary>
        public override void Copy()
        {
            try
            {
                if (!IsAnyTextRangeSelected)
                {
                    return;
                }

                Clipboard.SetText(SelectedText);

                UsageLogger.Log("HtmlCopy", SdmUsageSource.TextContextMenu);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to copy selected text", e);
            }
        }

        /// <summary>
        /// Builds the same filter JSON as the table navigation methods. When no table is found, the
        /// navigation mode stays unchanged and SelectedText is cleared. On success the mode becomes
        /// TableMode and SelectedText is set to the placeholder "(None)", which counts as a
        /// selection for IsAnyTextRangeSelected.
        /// </summary>
        protected override void EnterTableModeImpl(bool shouldTryWithFirstTable, out bool anyTablesFound)
        {
            var jsonString = JsonConvert.SerializeObject(
                new Tuple<bool, System.Collections.ObjectModel.ObservableCollection<string>>(
                    Settings.ShouldOnlySearchTableWithTwoOrMoreRows,
                    Settings.ShouldSearchTableWithKeywords ? Settings.TableSearchKeywords : new System.Collections.ObjectModel.ObservableCollection<string>()
                ));

            anyTablesFound = DispatchToJSApiStruct<bool>("enterTableMode", jsonString);
            if (!anyTablesFound)
            {
                SelectedText = null;
                AppEnvironment.Instance.ShowMessage(Resource.NoTableFoundMessage);
                return;
            }

            CurrentNavigationMode = NavigationMode.TableMode;
            SelectedText = "(None)";
        }

        protected override void EnterViewOnlyModeImpl()
        {
            CurrentNavigationMode = NavigationMode.BlockMode;
        }

        /// <summary>
        /// The bridge result is ignored. Setting SelectedText to an empty string makes
        /// IsAnyTextRangeSelected false until a new selection arrives.
        /// </summary>
        protected override void EnterFreeSelectModeImpl()
        {
            DispatchToJSApiStruct<bool>("enterTextMode");
            SelectedText = "";
            CurrentNavigationMode = NavigationMode.FreeTextMode;
        }

        public override void RefreshDocument()
        {
            AppEnvironment.Instance.ShowAsyncProgressBar(this);
            HtmlDocumentViewer.RefreshDocument();
        }

        public override void SaveAs()
        {
            HtmlDocumentViewer.ShowSaveAsFileDialog();
        }

        public override void Print()
        {
            HtmlDocumentViewer.Print();
        }

        public override void ShowFindDialog()
        {
            HtmlDocumentViewer.ShowFindDialog();
        }

        /// <summary>
        /// Collects the non-blank text of every cell in the selected table and lets
        /// NumberFormatParser narrow down the cultures. For example, [[{"text":"1,234.5"},{"text":"
        /// "}],[{"text":"7"}]] yields ["1,234.5","7"]. An empty selection returns all supported
        /// cultures, while a parse or bridge failure returns null.
        /// </summary>
        protected override List<CultureInfo> GuessCultureUnderTableMode()
        {
            try
            {
                string tableHtml = GetHtmlSelection;
                if (string.IsNullOrWhiteSpace(tableHtml))
                {
                    return NumberFormatParser.GetAllSupportedCultureInfo();
                }
                IList<string> retrievedNumbers = new List<string>();
                var table = JsonConvert.DeserializeObject<CellDef[][]>(tableHtml);
                for (int row = 0; row < table.Length; row++)
                {
                    for (int col = 0; (col < table[row].Length); col++)
                    {
                        string text = table[row][col].text;
                        if (!string.IsNullOrWhiteSpace(text))
                        {
                            retrievedNumbers.Add(text);
                        }
                    }
                }
                return NumberFormatParser.GuessPossibleCultures(retrievedNumbers);
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to guess culture under table mode", ex);
                return null;
            }

        }

        /// <summary>
        /// Reads the selection from the viewer's document, not from the view model's SelectedText.
        /// It falls back to all supported cultures when the selection is blank.
        /// </summary>
        protected override List<CultureInfo> GuessCultureUnderCellMode()
        {
            var text = HtmlDocumentViewer.Document.SelectedText;
            if (!string.IsNullOrWhiteSpace(text))
            {
                return NumberFormatParser.GuessPossibleCultures(text);
            }

            return NumberFormatParser.GetAllSupportedCultureInfo();
        }

        public override BeldeRix.SourceWrapper GetSource(TextExtent block)
        {
            return new BeldeRix.SourceWrapper();
        }
        #endregion

        public override void CopyLink()
        {
            try
            {
                if (!IsAnyTextRangeSelected)
                {
                    return;
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to copy selected hyperlink", e);
            }
        }

        /// <summary>
        /// Removes each CRLF line break together with the whitespace around it before using the URL
        /// as an anchor id. For example, "ab \r\n  cd" becomes "abcd". The page's answer becomes
        /// the new SelectedText, and the mode switches to free text.
        /// </summary>
        protected override void NavigateLinkImpl(Lib.Models.LinkNavigateEventArgs args)
        {
            var targetAnchorId = Regex.Replace(args.LinkUrl, @"\s*\r\n\s*", string.Empty);

            SelectedText = DispatchToJSApiClass<string>("selectSource", targetAnchorId);
            CurrentNavigationMode = NavigationMode.FreeTextMode;
            args.Handled = true;
        }
        #region Exporting

        /// <summary>
        /// HTML sources are sent with empty text and a null text extent; the exporting controller
        /// supplies the rest from this view model.
        /// </summary>
        protected override void SendSourceImpl(bool allTheWay)
        {
            ExportingController.SendSource("", allTheWay, false, BelreVo.SDM.Lib.Models.TextExtent.Null);
        }

        #endregion

        /// <summary>
        /// IsDisposed is set right away while the actual cleanup is queued on the main dispatcher
        /// at background priority. Because of this, repeated calls and the replace handler return
        /// early even before the cleanup has run. The tag-name cache is a singleton instance, and
        /// base.OnDispose runs only inside the queued work, after the viewer has been disposed.
        /// </summary>
        protected override void OnDispose()
        {
            if (IsDisposed)
            {
                return;
            }

            SDMUtilities.Utilities.AppEnvironment.BeginInvokeOnMainDispatcher(() =>
            {
                try
                {
                    HtmlTagNamePropertyCache.Instance.ClearCache();

                    if (DocumentViewer != null)
                    {
                        DocumentViewer.Dispose();
                    }

                    base.OnDispose();
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to dispose HTML document VM", e);
                }
            }, DispatcherPriority.Background);

            IsDisposed = true;
        }
    }
}
