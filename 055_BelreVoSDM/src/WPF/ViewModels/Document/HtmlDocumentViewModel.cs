/*
 * Drives an HTML document view by connecting a bound HtmlDocumentViewer, its browser control and
 * the BHO object to the shared document view model logic. Binding to a viewer creates the
 * exporting controller and subscribes to events from all three sources, and UnhookEvents removes
 * them again. Navigation modes, table stepping, culture guessing, link handling, source building
 * and search are handed to the BHO, which is always reached through the currently bound viewer.
 * Some browser events replace this document in the window, with a PDF view model or a new URL.
 * Disposal sets IsDisposed at once but runs the actual teardown later on the main dispatcher.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Controls.Document;
using BelreVo.SDM.WPF.Events;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Utilities;
using SDMUtilities.Models;
using SDMUtilities.Properties;
using SDMUtilities.Utilities;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;

#endregion

namespace BelreVo.SDM.WPF.ViewModels.Document
{
    /// <summary>
    /// An object for reflecting a document in Html form.
    /// </summary>
    public class HtmlDocumentViewModel : DocumentViewModel
    {
        #region Fields

        /// <summary>
        /// Created once in the constructor as an HtmlDocumentViewerContextMenu; UpdateContextMenu
        /// casts it back to that type to refresh its items and open it.
        /// </summary>
        private readonly ContextMenuViewModel _contextMenuViewModel;

        /// <summary>
        /// Gets the last clicked HTML element.
        /// </summary>
        private HtmlElement _lastClickedHtmlElement;

        #endregion

        /// <summary>
        /// Finds the BHO linked with this model.
        /// </summary>
        private DMBHO Bho
        {
            get
            {
                // Read from the bound viewer on every access instead of being cached, so it
                // follows whichever viewer is bound at the time.
                return HtmlDocumentViewer.Bho;
            }
        }
        /// <summary>
        /// Gets the HTML document viewer.
        /// </summary>
        /// <returns></returns>
        private HtmlDocumentViewer HtmlDocumentViewer
        {
            get
            {
                // The as-cast yields null when no viewer is bound yet or when the bound viewer is
                // of another kind; the hook and unhook methods check for this before subscribing.
                return DocumentViewer as HtmlDocumentViewer;
            }
        }

        /// <summary>
        /// Gets the web browser control this view model is bound to.
        /// </summary>
        private HtmlViewer Browser
        {
            get
            {
                // Null when no HTML viewer is bound, so callers test it before attaching browser
                // events.
                return HtmlDocumentViewer != null ? HtmlDocumentViewer.Browser : null;
            }
        }

        public override ContextMenuViewModel ContextMenuViewModel
        {
            get
            {
                return _contextMenuViewModel;
            }
        }

        public override bool SupportsLinking
        {
            get
            {
                return true;
            }
        }

        public override bool IsAnyTextRangeSelected
        {
            get
            {
                // A selection counts only when it holds non-whitespace characters; for example a
                // selection of "  " counts as none, so Copy, Cut and CopyLink do nothing with it.
                return !string.IsNullOrWhiteSpace(SelectedText);
            }
        }

        protected override bool IsReadyForNavigatingLinks
        {
            get
            {
                // Needs only a bound viewer; it does not require the BHO or the browser to be
                // present.
                return DocumentViewer != null;
            }
        }

        public override bool IsInInputMode
        {
            get
            {
                // Reports false while no HTML viewer is bound, instead of throwing.
                return HtmlDocumentViewer != null && HtmlDocumentViewer.IsInInputMode;
            }
        }

        #region Public Constructors

        /// <summary>
        /// The searcher is handed this instance so its nested methods can reach the BHO through
        /// Document; the BHO itself can only be used after BindToDocumentViewer has run.
        /// </summary>
        public HtmlDocumentViewModel(SdmWindowViewModel sdmWindowViewModel, IDocumentDefinition documentDefinition)
            : base(sdmWindowViewModel, documentDefinition)
        {
            _contextMenuViewModel = new HtmlDocumentViewerContextMenu(SdmWindowViewModel);
            Searcher = new HtmlSearchingViewModel(this);
        }

        /// <summary>
        /// Wraps the URL in a new mutable definition of type Html and passes it to the main
        /// constructor.
        /// </summary>
        public HtmlDocumentViewModel(SdmWindowViewModel sdmWindowViewModel, string url)
            : this(sdmWindowViewModel, new MutableDocumentDefinition(DocumentType.Html, url: url))
        { }

        #endregion

        /// <summary>
        /// Bind the viewer to model.
        /// </summary>
        /// <param name="viewer"></param>
        public override void BindToDocumentViewer(DocumentViewer viewer)
        {
            // The base call must come first, because it sets DocumentViewer, and both the Bho
            // lookup for the controller and HookHtmlEvents read from it.
            base.BindToDocumentViewer(viewer);
            ExportingController = new HtmlExportingController(SdmWindowViewModel, this, Bho);
            HookHtmlEvents();
        }

        #region Events

        #region HUB

        /// <summary>
        /// Subscribes to the three sources one by one; if one is missing, a warning is logged and
        /// the others are still hooked. Once disposed, nothing is attached, so binding late cannot
        /// bring handlers back.
        /// </summary>
        private void HookHtmlEvents()
        {
            if (IsDisposed) { return; }

            if (HtmlDocumentViewer != null)
            {
                HtmlDocumentViewer.DocumentDoubleClick += HtmlDocumentViewerOnDocumentDoubleClick;
                HtmlDocumentViewer.DocumentKeyDown += DocumentOnKeyDown;
                HtmlDocumentViewer.DocumentMouseClick += DocumentOnMouseClick;
                HtmlDocumentViewer.DocumentMouseMove += DocumentOnMouseMove;
                HtmlDocumentViewer.DocumentMouseUp += HtmlDocumentViewerOnDocumentMouseUp;
            }
            else
            {
                Logger.LogWarning("HtmlDocumentView appears to be null when trying to hook up events.");
            }

            if (Browser != null)
            {
                Browser.Navigating += HtmlDocumentViewerOnNavigationStarting;
                Browser.NewWindowRequested += HtmlDocumentViewerOnNewWindowRequested;
                Browser.NavigatingToPdfDoc += HtmlDocumentViewerOnNavigatingToPdfDoc;
                Browser.NavigationFinished += HtmlDocumentViewerOnNavigationFinished;
                Browser.FailedToObtainUnderlyingDocument += HtmlDocumentViewerOnFailedToObtainUnderlyingDocument;
            }
            else
            {
                Logger.LogWarning("Browser is null when trying to hook up events");
            }

            if (Bho != null)
            {
                Bho.NeedsToShowInfo += BhoOnNeedsToShowInfo;
                Bho.NavigationModeChange += BhoOnNavigationModeChange;
                Bho.SelectedTextChange += BhoOnSelectedTextChange;
            }
            else
            {
                Logger.LogWarning("Bho appears to be null when trying to hook up events.");
            }
            
        }

        /// <summary>
        /// Each source is unhooked in its own try block, so an exception while detaching one source
        /// is logged and does not stop the others from being detached.
        /// </summary>
        protected override void UnhookEvents()
        {
            try
            {
                if (HtmlDocumentViewer != null)
                {
                    HtmlDocumentViewer.DocumentKeyDown -= DocumentOnKeyDown;
                    HtmlDocumentViewer.DocumentMouseClick -= DocumentOnMouseClick;
                    HtmlDocumentViewer.DocumentMouseUp -= HtmlDocumentViewerOnDocumentMouseUp;
                    HtmlDocumentViewer.DocumentMouseMove -= DocumentOnMouseMove;
                    HtmlDocumentViewer.DocumentDoubleClick -= HtmlDocumentViewerOnDocumentDoubleClick;
                }
                else
                {
                    Logger.LogDebug("HtmlDocumentViewer appears to be null when unhooking events");
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to unhook HtmlDocumentViewer events", e);
            }

            try
            {
                if (Browser != null)
                {
                    Browser.Navigating -= HtmlDocumentViewerOnNavigationStarting;
                    Browser.NewWindowRequested -= HtmlDocumentViewerOnNewWindowRequested;
                    Browser.NavigatingToPdfDoc -= HtmlDocumentViewerOnNavigatingToPdfDoc;
                    Browser.NavigationFinished -= HtmlDocumentViewerOnNavigationFinished;
                }
                else
                {
                    Logger.LogDebug("Browser appears to be null when unhooking events");
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }

            try
            {
                if (Bho != null)
                {
                    Bho.NeedsToShowInfo -= BhoOnNeedsToShowInfo;
                    Bho.NavigationModeChange -= BhoOnNavigationModeChange;
                    Bho.SelectedTextChange -= BhoOnSelectedTextChange;
                }
                else
                {
                    Logger.LogDebug("Bho appears to be null when unhooking events");
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to unhook DMBHO events", e);
            }

        }

        /// <summary>
        /// When the browser cannot obtain a document for the URL, the same URL is reopened as a PDF
        /// view model that takes this document's place in the window. Nothing is done once
        /// disposed.
        /// </summary>
        private void HtmlDocumentViewerOnFailedToObtainUnderlyingDocument(object sender, EventArgs eventArgs)
        {
            try
            {
                if (IsDisposed) { return; }
                

                //Create the pdf document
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
                // Signals that the current workload has ended once the browser finishes
                // navigating.
                OnWorkloadFinished();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Ends the workload first and then swaps this document for the view model that
        /// CreateDocumentViewModel builds from the target URL.
        /// </summary>
        private void HtmlDocumentViewerOnNavigatingToPdfDoc(HtmlViewer sender, string parameter)
        {
            try
            {
                OnWorkloadFinished();
                Logger.LogDebug("Replacing current HTML document with PDF document targetting: " + parameter);
                SdmWindowViewModel.ReplaceDocument(this, CreateDocumentViewModel(parameter, SdmWindowViewModel, true));
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// A request for a new window does not open one; its URL is passed to the window view
        /// model's NavigateToUrl with both flags false.
        /// </summary>
        private void HtmlDocumentViewerOnNewWindowRequested(HtmlViewer sender, string parameter)
        {
            try
            {
                OnWorkloadFinished();

                SdmWindowViewModel.NavigateToUrl(parameter, false, false);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Handle the document double click event by sending the selected source.
        /// </summary>
        /// <param name="eventArgs">Arguments containing the mouse clicked event details.</param>
        private void HtmlDocumentViewerOnDocumentDoubleClick(HtmlDocumentDoubleClickEventArgs eventArgs)
        {
            // The IsHandled check stops one double click from being handled twice. The flag is set
            // before the work is done, so the event stays marked handled even if sending throws.
            // The result of SendSource is ignored, and usage is logged only when a non-blank
            // selection exists afterwards.
            try
            {
                if (eventArgs.IsHandled) { return; }

                eventArgs.IsHandled = true;

                Bho?.NotifyDocumentDoubleClick();

                SendSource();

                if (IsAnyTextRangeSelected)
                {
                    UsageLogger.Log(SdmUsageEvent.SendSourceUsingDoubleClickEvent);
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to handle document double click event.", e);
            }
        }

        /// <summary>
        /// Handle document mouse up event (to popup context menu).
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">Arguments containing the mouse up event details.</param>
        private void HtmlDocumentViewerOnDocumentMouseUp(object sender, HtmlElementEventArgs e)
        {
            try
            {
                // Only the right button is handled here; other mouse-up events are left for the
                // browser to process.
                if (e.MouseButtonsPressed == MouseButtons.Right)
                {
                    var clickedElement = HtmlDocumentViewer.GetHtmlElementFromPosition(e.MousePosition);
                    // Stored even when null, so that CopyLink cannot act on an element from an
                    // earlier right click.
                    _lastClickedHtmlElement = clickedElement;
                    if (clickedElement == null)
                    {
                        Logger.LogWarning("Failed to obtain clicked element.");
                        return;
                    }

                    // Hands the context menu the clicked element and whether text is selected, so
                    // it can decide which items to show.
                    UpdateContextMenu(new HtmlSelectionStateParameters(clickedElement, IsAnyTextRangeSelected));

                    // Setting ReturnValue to false on an HtmlElementEventArgs cancels the
                    // browser's default action, here its own context menu.
                    e.ReturnValue = false;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to handle document mouse down event", ex);
            }
        }

        /// <summary>
        /// Handle the event which BHO wants to show necessary information.
        /// </summary>
        private void BhoOnNeedsToShowInfo(string text)
        {
            try
            {
                // Shows the BHO's text through the application's message display.
                AppEnvironment.Instance.ShowMessage(text);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Handle the event which BHO wants to change navigation mode.
        /// </summary>
        /// <param name="mode">The mode to switch to.</param>
        private void BhoOnNavigationModeChange(int mode)
        {
            try
            {
                // The BHO's integer is cast directly, so it has to equal the numeric value of a
                // NavigationMode member.
                CurrentNavigationMode = (NavigationMode) mode;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Handle the event which the selected text changed in DMBHO.
        /// </summary>
        /// <param name="text">The selected text in current document.</param>
        private void BhoOnSelectedTextChange(string text)
        {
            try
            {
                // After the selection changes, command availability is queried again, so commands
                // that depend on a selection, such as copy and cut, refresh their enabled state.
                SelectedText = text;
                CommandManager.InvalidateRequerySuggested();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Handle the ESC key.
        /// </summary>
        /// <returns>True if successfully reset the focus and document selection.</returns>
        public override bool HandleEscKeyEvent()
        {
            try
            {
                // Returns whatever the BHO reports for the Esc key; any exception is logged and
                // reported as false.
                return Bho.EscPress();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }

        /// <summary>
        /// Handle the enter key event. Send the selected text to Excel if any.
        /// </summary>
        /// <returns>True if successfully send selected text.</returns>
        public override bool HandleEnterKeyEvent()
        {
            try
            {
                // Disable the RalroMexHelper when in Document Editing mode
                if (HtmlDocumentViewer.IsInInputMode) { return false; }         // if false, then all good, else continue
                // While the viewer is in input mode, false is returned and the key is reported as
                // not handled. Otherwise the source is sent and usage is logged only when sending
                // succeeds.
                bool success = SendSource();
                if (success)
                {
                    UsageLogger.Log(SdmUsageEvent.SendSourceUsingEnterKey);
                }
                return success;
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }

        /// <summary>
        /// Handle the Ctrl key + Enter key event.
        /// </summary>
        /// <returns>True if successfully send selected text.</returns>
        public override bool HandleCtrlEnterKeyEvent()
        {
            try
            {
                // Disable the RalroMexHelper when in Document Editing mode
                if (HtmlDocumentViewer.IsInInputMode) { return false; }         // if false, then all good, else continue
                // Uses the same input-mode guard as Enter but calls SendSource with true, and logs
                // no usage event.
                return SendSource(true);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Runs the base update first, then sets the BHO's source app to Html and queries command
        /// availability again, so commands match the new document.
        /// </summary>
        protected override void ViewerOnDocumentChanged(LinkDocumentType type, Uri url, string title)
        {
            try
            {
                base.ViewerOnDocumentChanged(type, url, title);
                Bho.SourceApp = SdmSourceApp.Html;
                CommandManager.InvalidateRequerySuggested();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Detect end of RalroMex task by mouse click
        /// </summary>
        private void DocumentOnMouseClick(object sender, HtmlElementEventArgs htmlElementEventArgs)
        {
            try
            {
                // Forwards the click to the BHO when one is present.
                Bho?.NotifyDocumentClick();
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to handle document click event.", e);
            }
        }

        /// <summary>
        /// Detect end of RalroMex task by mouse move.
        /// </summary>
        private void DocumentOnMouseMove(object sender, HtmlElementEventArgs htmlElementEventArgs)
        {
            try
            {
                // Forwards the mouse move to the BHO when one is present; moves with no BHO are
                // ignored.
                Bho?.NotifyDocumentMouseMove();
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to handle document mouse move event,", e);
            }
        }

        private void DocumentOnKeyDown(object sender, HtmlElementEventArgs e)
        {
            try
            {
                // 67 is the virtual-key code of C, so Ctrl+C copies the tracked SelectedText
                // directly and does not go through the shared key handler.
                if (e.CtrlKeyPressed && e.KeyPressedCode == 67)
                {
                    Copy();
                    return;
                }

                // Turns the browser keystroke into a WinForms KeyEventArgs so the shared
                // KeyDownHandler can process it; if that handler marks it handled, ReturnValue
                // false stops the browser from also acting on the key.
                KeyEventArgs dotNetKeyEvent = new KeyEventArgs(HtmlHelpers.GetHtmlKeyStrokeKeys(e));

                KeyDownHandler.HandleKeyEvent(dotNetKeyEvent);

                if (dotNetKeyEvent.Handled)
                {
                    e.ReturnValue = false;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to handle HTML document key down event", ex);
            }
        }

        private void HtmlDocumentViewerOnNavigationStarting(object sender,
            WebBrowserNavigatingEventArgs webBrowserNavigatingEventArgs)
        {
            // Shows a progress bar tied to this document each time the browser starts a
            // navigation.
            AppEnvironment.Instance.ShowAsyncProgressBar(this);
        }

        /// <summary>
        /// Handle the arrow key. To navigate in the document.
        /// </summary>
        protected override void HandleArrowKeyNavigate(KeyEventArgs e, bool isCtrlDown)
        {
            // The switch works by key and mode. Up in Tables mode moves to the previous table, and
            // Down in Tables mode to the next one. Up in Rows or FreeSelect mode and Down in Rows,
            // Columns or FreeSelect mode go to the BHO. Up in Columns mode and Up or Down in
            // ViewOnly mode do nothing. Every other key goes to the BHO in any mode. In each case
            // that reaches the end, including the ones that do nothing, the event is marked
            // handled and focus returns to the viewer.
            try
            {
                // Only handle events when we are not in Document Editing mode (i.e. the IsInInputMode flag is false)
                if (e.Handled || HtmlDocumentViewer.IsInInputMode) { return; }      // if false, continue, else it was handled

                AppEnvironment.LogKeyboardDebuggingMessage("HTMLDocumentViewModel is handling keyboard navigation event.");

                switch (e.KeyCode)
                {
                    case Keys.Up when CurrentNavigationMode == NavigationMode.Tables:
                        PreviousTable();
                        break;
                    case Keys.Up when CurrentNavigationMode == NavigationMode.Rows:
                    case Keys.Up when CurrentNavigationMode == NavigationMode.FreeSelect:
                        // The using block disposes the progress bar once the synchronous Navigate
                        // call returns, so it shows only while the BHO is moving.
                        using (var dialog = AppEnvironment.Instance.ShowAsyncProgressBar())
                        {
                            Bho.Navigate(e.KeyValue, isCtrlDown);
                        }
                        break;
                    case Keys.Down when CurrentNavigationMode == NavigationMode.Tables:
                        NextTable();
                        break;
                    case Keys.Down when CurrentNavigationMode == NavigationMode.Rows:
                    case Keys.Down when CurrentNavigationMode == NavigationMode.Columns:
                    case Keys.Down when CurrentNavigationMode == NavigationMode.FreeSelect:
                        using (var dialog = AppEnvironment.Instance.ShowAsyncProgressBar())
                        {
                            Bho.Navigate(e.KeyValue, isCtrlDown);
                        }
                        break;
                    // Up or Down in a mode not matched above falls through to here; they do
                    // nothing, yet are still marked handled below.
                    case Keys.Up:
                    case Keys.Down:
                        break;
                    default:
                        using (var dialog = AppEnvironment.Instance.ShowAsyncProgressBar())
                        {
                            Bho.Navigate(e.KeyValue, isCtrlDown);
                        }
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

        #region Navigation

        private void RefreshCanNavigatePrevNextCommand()
        {
            // Copies the BHO's next and previous availability into the base flags; it is called
            // after each table step so the navigation commands match the new position.
            CanNavigateToNextElement = Bho.CanNavigateNext;
            CanNavigateToPreviousElement = Bho.CanNavigatePrev;
        }

        /// <summary>
        /// Under ‘Row selection’ mode, pressing right key arrow enter column mode.
        /// </summary>
        /// <returns>True if succeed.</returns>
        protected override bool EnterColumnModeImpl()
        {
            // Success depends on the BHO being able to switch from the currently selected cell.
            return Bho.EnterColumnModeFromSelectedCell();
        }

        /// <summary>
        /// Under ‘Column selection’ mode, pressing left key arrow enter row mode.
        /// </summary>
        /// <returns>True if succeed.</returns>
        protected override bool EnterRowModeImpl()
        {
            return Bho.EnterRowModeFromSelectedCell();
        }

        /// <summary>
        /// Select the next table and make it current.
        /// </summary>
        public override void NextTableImpl()
        {
            // The keyword setting decides how the BHO searches for tables. The flags are refreshed
            // after the move so the commands reflect the new table.
            Bho.NavigateNextTable(Settings.ShouldSearchTableWithKeywords);
            RefreshCanNavigatePrevNextCommand();
            FocusOnDocumentViewer();
        }

        /// <summary>
        /// Select the previous table and make it current.
        /// </summary>
        public override void PreviousTableImpl()
        {
            Bho.NavigatePrevTable(Settings.ShouldSearchTableWithKeywords);
            RefreshCanNavigatePrevNextCommand();
            FocusOnDocumentViewer();
        }

        /// <summary>
        /// Paste to Html viewer.
        /// </summary>
        public override void Paste()
        {
            try
            {
                // SendKeys sends to the active window, so the viewer window is brought to the
                // foreground first; Ctrl+V then lets the browser paste by itself.
                Import.SetForegroundWindow(HtmlDocumentViewer.Handle);
                SendKeys.Send("^v");

                UsageLogger.Log(nameof(SdmUsageEvent.HtmlPaste), SdmUsageSource.Html);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to paste text", e);
            }
        }

        /// <summary>
        /// Cut text from Html viewer.
        /// </summary>
        public override void Cut()
        {
            try
            {
                if (!IsAnyTextRangeSelected) { return; }
                Import.SetForegroundWindow(HtmlDocumentViewer.Handle);
                // Sends Ctrl+X the same way as Paste does, but only when a non-blank selection
                // exists.
                SendKeys.Send("^x");

                UsageLogger.Log(nameof(SdmUsageEvent.HtmlViewSource), SdmUsageSource.Html);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to cut selected text", e);
            }
        }

        /// <summary>
        /// Copy the text from Html viewer.
        /// </summary>
        public override void Copy()
        {
            try
            {
                if (!IsAnyTextRangeSelected) { return; }
                // The clipboard receives the BHO-reported SelectedText instead of the browser
                // copying its own selection.
                System.Windows.Forms.Clipboard.SetText(SelectedText);

                UsageLogger.Log(nameof(SdmUsageEvent.HtmlCopy), SdmUsageSource.Html);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to copy selected text", e);
            }
        }

        /// <summary>
        /// Enter table mode.
        /// </summary>
        /// <param name="shouldTryWithFirstTable">If set to true, it selects the first table after entering the table mode.</param>
        /// <param name="anyTablesFound">Indicates if there are any tables found by the underlying logic.</param>
        protected override void EnterTableModeImpl(bool shouldTryWithFirstTable, out bool anyTablesFound)
        {
            // ToggleTableMode returns whether any table was found; if none was, the user gets a
            // message and the out value tells the caller so.
            anyTablesFound = Bho.ToggleTableMode();
            if (!anyTablesFound)
            {
                AppEnvironment.Instance.ShowMessage(Resource.NoTableFoundMessage);
            }
        }

        /// <summary>
        /// Enter view only mode.
        /// </summary>
        protected override void EnterViewOnlyModeImpl()
        {
            // The BHO is switched first and the local mode afterwards, so the two match unless the
            // BHO call throws.
            Bho.EnterNoneMode();
            CurrentNavigationMode = NavigationMode.ViewOnly;
        }

        /// <summary>
        /// Enter free select mode.
        /// </summary>
        protected override void EnterFreeSelectModeImpl()
        {
            // Same order as view-only mode: the BHO enters free-select cell mode first, then the
            // local mode is updated.
            Bho.EnterFreeSelectCellMode();
            CurrentNavigationMode = NavigationMode.FreeSelect;
        }

        #endregion

        public override void RefreshDocument()
        {
            // Shows the progress bar before asking the viewer to reload the page.
            AppEnvironment.Instance.ShowAsyncProgressBar(this);
            HtmlDocumentViewer.RefreshDocument();
        }

        public void ViewSource()
        {
            HtmlDocumentViewer.ViewSource();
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
            // Toggles search mode on the searcher, if one exists.
            Searcher?.ToggleSearchMode();
        }

        protected override List<CultureInfo> GuessCultureUnderTableMode()
        {
            // The BHO inspects the current table to guess candidate cultures.
            return Bho.GuessCultureUnderTableMode();
        }

        protected override List<CultureInfo> GuessCultureUnderCellMode()
        {
            // The same as the table version, but based on the BHO's cell-mode selection.
            return Bho.GuessCultureUnderCellMode();
        }

        public override SourceWrapper GetSource(TextExtent block)
        {
            // The source comes entirely from the BHO's get_LinkSourceToSend, called with false and
            // this view model.
            return Bho.get_LinkSourceToSend(false, this);
        }

        /// <summary>
        /// Copy Link Url to clipboard if the source body of text does contain the hyperlinks.
        /// </summary>
        public override void CopyLink()
        {
            try
            {
                if (!IsAnyTextRangeSelected) { return; }
                // Needs both a non-blank selection and a hyperlink at the element last
                // right-clicked; if either is missing, nothing is copied.
                if (!HtmlHelpers.TryGetClickedHyperLink(_lastClickedHtmlElement, out string url))
                { return; }

                System.Windows.Forms.Clipboard.SetText(url);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to copy selected hyperlink", e);
            }
        }

        protected override void NavigateLinkImpl(LinkNavigateEventArgs args)
        {
            // Opens the link's URL through the BHO and marks the event handled.
            Bho.ViewSource(args.LinkUrl);
            args.Handled = true;
        }

        protected override void SendSourceImpl(bool allTheWay)
        {
            // Sends through the controller created at binding, with an empty string, the caller's
            // flag, false, and TextExtent.Null.
            ExportingController.SendSource("", allTheWay, false, TextExtent.Null);
        }

        /// <summary>
        /// Update the context menu for HTML viewer.
        /// </summary>
        /// <param name="selectionParameters">Contains the type of selection and what is selected in HTML viewer</param>
        private void UpdateContextMenu(HtmlSelectionStateParameters selectionParameters)
        {
            // The pattern check gets the concrete menu type; any other type is logged and the menu
            // stays closed.
            if (!(ContextMenuViewModel is HtmlDocumentViewerContextMenu htmlDocumentViewerContextMenu))
            {
                Logger.LogError("Failed to obtain the context menu view model for HTML viewer.");
                return;
            }

            // Update whether the copy link option in context menu should exist or not.
            htmlDocumentViewerContextMenu.UpdateContextMenu(selectionParameters);
            
            // The menu opens only when the update left it with at least one item, so an empty menu
            // never pops up.
            if (htmlDocumentViewerContextMenu.Count > 0)
            {
                htmlDocumentViewerContextMenu.IsOpen = true;
            }
        }

        protected override void OnDispose()
        {
            // IsDisposed is set right after scheduling, so a second call returns here and the
            // teardown is not queued twice.
            if (IsDisposed) { return; }

            // Teardown is queued on the main dispatcher at Background priority. It clears the
            // shared tag-name cache, disposes the viewer and then runs the base disposal, and any
            // failure is logged.
            AppEnvironment.BeginInvokeOnMainDispatcher(
                () =>
                {
                    try
                    {
                        HtmlTagNamePropertyCache.Instance.ClearCache();

                        DocumentViewer?.Dispose();
                        base.OnDispose();
                    }
                    catch (Exception e)
                    {
                        Logger.LogError("Failed to dispose HTML document VM", e);
                    }
                }
                , DispatcherPriority.Background);

            // Set before the queued teardown runs, so handlers that check IsDisposed stop acting
            // right away.
            IsDisposed = true;
        }

        /// <summary>
        /// Maps the generic search workflow onto the BHO of the owning document, reached through
        /// Document.
        /// </summary>
        public class HtmlSearchingViewModel : DocumentSearchingViewModel<HtmlDocumentViewModel>
        {
            public HtmlSearchingViewModel(HtmlDocumentViewModel document) : base(document)
            { }

            protected override void SearchPrevImpl()
            {
                Document.Bho.SearchPreviousTerm();
            }

            protected override void SearchNextImpl()
            {
                Document.Bho.SearchNextTerm();
            }

            protected override bool Search(string term, bool shouldSearchWithWholeWord, bool shouldSearchWithCaseMatching)
            {
                // Any nonzero result from the BHO counts as success.
                return Document.Bho.SearchTerms(
                    term, shouldSearchWithWholeWord, shouldSearchWithCaseMatching) != 0;
            }

            public override void ClearSearch()
            {
                base.ClearSearch();
                Document.Bho.ClearSearch();
            }

            protected override void OnSearchCompleted()
            {
                base.OnSearchCompleted();
                int matchesCount = Document.Bho.NumberOfSearchMatches;

                // Builds the result text from the BHO's counters; for example, index 3 out of 12
                // matches gives "3 of 12", and zero matches clears the message to null.
                SearchResultMessage = matchesCount == 0 ? null :
                    $"{Document.Bho.CurrentSearchResultIndex} of {matchesCount}";
            }
        }
    }
}
