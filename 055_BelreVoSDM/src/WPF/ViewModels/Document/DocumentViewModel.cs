/*
 * Base view model for one open document: a static factory picks the concrete subclass from the
 * document definition, and subclasses do the viewer-specific work through the abstract members
 * while this class keeps the shared state. That state is the navigation mode, the culture choice,
 * the table-navigation flags and a pending link navigation. Once BindToDocumentViewer attaches a
 * viewer, each DocumentChanged event refreshes the definition's URL and title and records history.
 * It also pushes the document onto the navigation stack when the URL changed, resets the mode and
 * replays any deferred link navigation. Mode changes run the subclass Impl first and then set
 * CurrentNavigationMode, which raises every dependent notification. Disposal removes the
 * formula-builder subscription made in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.KeyHandlers;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.WPF.Utilities;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using BelreVo.Utilities.Atlas;
using SDMUtilities;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using Logger = EvtaTra.Utilities.Logger;
using RelayCommand = DMUtilities.RelayCommand;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;

namespace BelreVo.SDM.WPF.ViewModels.Document
{
    /// <summary>
    /// Subclasses supply the viewer work (selection, tables, links, sending, culture guessing)
    /// while this class decides when each step runs and keeps the mode and command state
    /// consistent.
    /// </summary>
    public abstract class DocumentViewModel : ViewModelBase, ICultureResolver, INotifyWorkloadFinished
    {
        #region Protected constructs

        /// <summary>
        /// Built in the constructor around this instance, so it is available before any viewer is
        /// bound.
        /// </summary>
        protected readonly DocumentViewerKeyDownHandler KeyDownHandler;

        /// <summary>
        /// Stays null until BindToDocumentViewer runs; the focus helpers check for null, while
        /// ViewerOnDocumentChanged can use it directly because it is only subscribed after binding.
        /// </summary>
        protected BelreVo.SDM.WPF.Controls.Document.DocumentViewer DocumentViewer;

        /// <summary>
        /// A link navigation requested before the subclass was ready; it holds at most one request,
        /// so a newer one replaces an older one, and it is cleared after it runs.
        /// </summary>
        protected Action NavigateLinkAction;

        public readonly SdmWindowViewModel SdmWindowViewModel;

        /// <summary>
        /// Previous starts true and next false; each setter below also changes the other flag.
        /// </summary>
        private bool _canNavigateToPreviousElement = true, _canNavigateToNextElement;

        private List<CultureInfo> _availableCultureInfo;

        private List<CultureInfoOption> _allCultureOptions;

        /// <summary>
        /// -1 means no culture option is selected.
        /// </summary>
        private int _currentSelectedCultureOptionIndex = -1;

        private NavigationMode _currentNavigationMode;

        /// <summary>
        /// Read on every DocumentChanged: ViewOnly keeps the document in view-only mode, and any
        /// other value puts it back into free-select mode.
        /// </summary>
        public NavigationMode InitialMode = NavigationMode.FreeSelect;

        private BitmapImage _icon;

        /// <summary>
        /// URL of the last entry pushed onto the navigation stack, used to skip repeated pushes for
        /// the same address.
        /// </summary>
        private string _lastRecordedUrl;

        private DocumentSearchingViewModel _searcher;

        private string _selectedText;

        private IDocumentDefinition _documentDefinition;

        private DocumentNavigationViewModel _navigator;

        private bool _isSettingsSectionOpen;

        protected DocumentViewModel(SdmWindowViewModel sdmWindowViewModel, IDocumentDefinition docDefinition)
        {
            SdmWindowViewModel = sdmWindowViewModel;
            KeyDownHandler = new DocumentViewerKeyDownHandler(this);
            DocumentDefinition = docDefinition;
            // This subscription to the shared formula builder is removed in OnDispose.
            SdmWindowViewModel.FormulaBuilderViewModel.PropertyChanged += FormulaBuilderViewModelOnPropertyChanged;
        }

        /// <summary>
        /// Both visibility properties depend on IsFormulaBuilderAvailable, so the view is told to
        /// re-read them whenever that value changes.
        /// </summary>
        private void FormulaBuilderViewModelOnPropertyChanged(object sender,
            System.ComponentModel.PropertyChangedEventArgs propertyChangedEventArgs)
        {
            if (propertyChangedEventArgs.PropertyName == "IsFormulaBuilderAvailable")
            {
                OnPropertyChanged("ShouldShowSelectionSection");
                OnPropertyChanged("ShouldShowFormulaBuilder");
            }
        }

        /// <summary>
        /// A second call only logs a warning, then replaces the viewer and subscribes to the new
        /// viewer's DocumentChanged.
        /// </summary>
        public virtual void BindToDocumentViewer(BelreVo.SDM.WPF.Controls.Document.DocumentViewer viewer)
        {
            if (DocumentViewer != null)
            {
                Logger.LogWarning("Trying to bind to another document viewer. Logic error?");
            }
            DocumentViewer = viewer;
            viewer.DocumentChanged += ViewerOnDocumentChanged;
            IsViewerFullyInitialized = true;
        }

        /// <summary>
        /// Wraps a plain URL in a MutableDocumentDefinition, because ViewerOnDocumentChanged later
        /// writes Url and Title back into the definition.
        /// </summary>
        public static DocumentViewModel CreateDocumentViewModel(string url, SdmWindowViewModel sdmWindowViewModel,
            bool shouldTryToReuseActiveDoc)
        {
            return CreateDocumentViewModel(new MutableDocumentDefinition(url), sdmWindowViewModel,
                shouldTryToReuseActiveDoc);
        }

        /// <summary>
        /// Checks run in a fixed order, so a definition of type Pdf gets the PDF view model even if
        /// its URL is "Home Page". Any non-PDF document falls through to one of the HTML view
        /// models.
        /// </summary>
        public static DocumentViewModel CreateDocumentViewModel(IDocumentDefinition documentDefinition,
            SdmWindowViewModel sdmWindowViewModel, bool shouldTryToReuseActiveDoc)
        {
            if (documentDefinition.DocumentType == DocumentType.Pdf)
            {
                Logger.LogDebug("Creating new PDF document for URL: " + documentDefinition.Url);
                return new PdfiumDocumentViewModel(sdmWindowViewModel, documentDefinition);
            }

            // string.Equals here is ordinal and case-sensitive, so only the exact text "Home Page"
            // matches, and a null URL simply fails the test.
            if ("Home Page".Equals(documentDefinition.Url))
            {
                Logger.LogDebug("Creating new View only document for URL: " + documentDefinition.Url);
                return new SdmHomepageViewModel(sdmWindowViewModel, documentDefinition);
            }

            // When this feature flag is on, HtmlDocumentViewModel is used; otherwise
            // CefHtmlDocumentViewModel is the fallback.
            if (AtlasProductValidity.IsAtlasFeatureActive("SdmIeBrowser"))
            {
                Logger.LogDebug("Creating old IE HTML document for URL: " + documentDefinition.Url);
                return new HtmlDocumentViewModel(sdmWindowViewModel, documentDefinition);
            }

            Logger.LogDebug("Creating new CEF HTML document for URL: " + documentDefinition.Url);
            return new CefHtmlDocumentViewModel(sdmWindowViewModel, documentDefinition);
        }

        /// <summary>
        /// Opens the configured homepage address, so an address of exactly "Home Page" yields the
        /// homepage view model.
        /// </summary>
        public static DocumentViewModel CreateDefaultDocument(SdmWindowViewModel sdmWindowViewModel,
            bool shouldReuseTab = false)
        {
            return CreateDocumentViewModel(sdmWindowViewModel.Settings.HomepageAddress, sdmWindowViewModel,
                                                                                    shouldReuseTab);
        }

        public event EventHandler WorkloadFinished;

        /// <summary>
        /// Runs every time the viewer reports a new document. Any exception is logged and
        /// swallowed, which means WorkloadFinished is not raised for that change.
        /// </summary>
        protected virtual void ViewerOnDocumentChanged(LinkDocumentType type, Uri url, string title)
        {
            try
            {
                // A null Uri becomes "", and a blank value does not overwrite the URL the
                // definition already holds.
                string urlString = url == null ? "" : url.ToString();
                if (!string.IsNullOrWhiteSpace(urlString))
                {
                    // The url can be empty when navigating between doc and HTML, or PDF.
                    DocumentDefinition.Url = urlString;
                }

                // The title is refreshed on every change, even when the URL was kept.
                DocumentDefinition.Title =
                    DocumentViewer.GetDocumentTitle();

                // Set HistoryRecord for NavigationHistoryManager
                NavigationHistoryManager.Instance.SetHistoryRecord(DocumentDefinition);

                // Log into the navigation stack
                bool shouldAddNewHistory = !DocumentHelper.AreUrlTheSame(_lastRecordedUrl, urlString);
                // After two changes that both report a null URL, the comparison is between "" and
                // "", so no second stack entry is pushed.
                if (shouldAddNewHistory)
                {
                    _lastRecordedUrl = urlString;
                    SdmWindowViewModel.NavigationStackManager.PushDocumentIntoStack(this);
                }

                if (SupportsLinking)
                {
                    // The mode reset runs on every document change. Free-select is entered with no
                    // usage log and no side-panel change.
                    if (InitialMode != NavigationMode.ViewOnly)
                    {
                        // HTML navigation can be too quick that SDM may not be ready to accept callbacks yet.
                        // The QorumServer that RalroMex 3.0 uses currently doesn't support multi-threading and
                        // a network delay is expected. Thus the link-navigation is deferred to a later time.
                        EnterFreeSelectMode(false, false);
                    }
                    else
                    {
                        EnterViewOnlyMode();
                    }

                    // The dispatcher callback checks NavigateLinkAction only when it runs at
                    // background priority, so a request stored by NavigateLink before then is
                    // still picked up.
                    SDMUtilities.Utilities.AppEnvironment.BeginInvokeOnMainDispatcher(async () =>
                    {
                        if (NavigateLinkAction != null)
                        {
                            // The pending action runs 100 ms after the callback starts. It is
                            // cleared only after it has run, so an exception escaping it leaves
                            // the action in place.
                            await DelayedActionAsync(NavigateLinkAction,100);
                            NavigateLinkAction = null;
                        }
                    }, System.Windows.Threading.DispatcherPriority.Background);
                }

                // Raised after the link handling has been queued, not after the deferred
                // navigation has finished.
                OnWorkloadFinished();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Awaits on the caller's context and then invokes the action, so an exception from the
        /// action ends up in the returned task; the action built by NavigateLink catches and logs
        /// its own errors.
        /// </summary>
        public static async Task DelayedActionAsync(Action NavigateLinkAction, int delayInMilliseconds)
        {
            await Task.Delay(delayInMilliseconds);
            NavigateLinkAction.Invoke();
        }

        /// <summary>
        /// No-op hook for subclasses that must act before their document closes.
        /// </summary>
        public virtual void OnDocumentWillClose()
        {
        }

        #endregion

        #region Public methods & properties

        /// <summary>
        /// Set by BindToDocumentViewer and never reset in this class.
        /// </summary>
        public bool IsViewerFullyInitialized { get; private set; }

        public BelreVo.SDM.WPF.Manager.ExportingController ExportingController { get; protected set; }

        public virtual bool ShouldShowCoordinates
        {
            get { return false; }
        }

        public virtual string CoordinateDiagnostics { get; set; }

        public IDocumentDefinition DocumentDefinition
        {
            get { return _documentDefinition; }
            set
            {
                _documentDefinition = value;
                OnPropertyChanged("DocumentDefinition");
            }
        }

        /// <summary>
        /// The setter has no equality check, so assigning the same text still re-guesses the
        /// cultures and raises SelectedText.
        /// </summary>
        public string SelectedText
        {
            get { return _selectedText; }
            set
            {
                _selectedText = value;
                OnDocumentSelectionChanged();
            }
        }

        /// <summary>
        /// Similar to <see cref="System.Windows.Input.ApplicationCommands.SaveAs"/>
        /// </summary>
        public abstract void SaveAs();

        /// <summary>
        /// Similar to <see cref="System.Windows.Input.ApplicationCommands.Print"/>
        /// </summary>
        public abstract void Print();

        public abstract void RefreshDocument();

        public abstract void ShowFindDialog();
        #endregion

        #region Public properties and methods related to Links

        public BitmapImage Icon
        {
            get { return _icon; }
            set
            {
                _icon = value;
                OnPropertyChanged("Icon");
            }
        }

        public DocumentSearchingViewModel Searcher
        {
            get { return _searcher; }
            set
            {
                _searcher = value;
                OnPropertyChanged("Searcher");
            }
        }

        public DocumentNavigationViewModel Navigator
        {
            get { return _navigator; }
            set
            {
                _navigator = value;
                OnPropertyChanged("Navigator");
                OnPropertyChanged("IsNavigationAvailable");
            }
        }

        public bool IsNavigationAvailable
        {
            get { return Navigator != null; }
        }

        public virtual string PostData
        {
            get { return ""; }
        }

        /// <summary>
        /// There is no equality check. Every derived mode property is re-announced, OnModeChanged
        /// runs after the notifications, and command availability is requeried last.
        /// </summary>
        public NavigationMode CurrentNavigationMode
        {
            get { return _currentNavigationMode; }
            set
            {
                _currentNavigationMode = value;
                OnPropertyChanged("CurrentNavigationMode");
                OnPropertyChanged("IsInFreeSelectMode");
                OnPropertyChanged("IsInTableMode");
                OnPropertyChanged("ShouldShowSelectionSection");
                OnPropertyChanged("ShouldSupportNavigation");
                OnPropertyChanged("IsInViewOnlyMode");
                OnPropertyChanged("ShouldShowFormulaBuilder");
                OnModeChanged(value);
                CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <summary>
        /// Turning free-select off goes to view-only mode and logs that usage; it never goes to
        /// table mode.
        /// </summary>
        public bool IsInFreeSelectMode
        {
            get { return CurrentNavigationMode == NavigationMode.FreeSelect; }
            set
            {
                if (value == IsInFreeSelectMode)
                {
                    return;
                }

                if (!value)
                {
                    EnterViewOnlyMode(true);
                    return;
                }

                EnterFreeSelectMode();
            }
        }

        /// <summary>
        /// Turning table mode off returns to free-select. Turning it on starts from the first
        /// table.
        /// </summary>
        public bool IsInTableMode
        {
            get { return CurrentNavigationMode == NavigationMode.TableSelect; }
            set
            {
                if (value == IsInTableMode)
                {
                    return;
                }

                if (!value)
                {
                    EnterFreeSelectMode();
                    return;
                }

                EnterTableMode(shouldTryWithFirstTable: true);
            }
        }

        /// <summary>
        /// Turning view-only off returns to free-select with usage logged.
        /// </summary>
        public bool IsInViewOnlyMode
        {
            get { return CurrentNavigationMode == NavigationMode.ViewOnly; }
            set
            {
                if (value == IsInViewOnlyMode)
                {
                    return;
                }

                if (!value)
                {
                    EnterFreeSelectMode();
                    return;
                }

                EnterViewOnlyMode();
            }
        }

        /// <summary>
        /// Only one of this and ShouldShowFormulaBuilder can be true, and both are false outside
        /// free-select mode.
        /// </summary>
        public bool ShouldShowSelectionSection
        {
            get { return IsInFreeSelectMode && !SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaBuilderAvailable; }
        }

        public bool ShouldShowFormulaBuilder
        {
            get { return IsInFreeSelectMode && SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaBuilderAvailable; }
        }

        /// <summary>
        /// True only for PDF documents.
        /// </summary>
        public bool ShouldShowExportNegative
        {
            get { return DocumentDefinition.DocumentType == DocumentType.Pdf; }
        }

        public bool ShouldSupportNavigation
        {
            get { return IsInTableMode; }
        }

        public bool IsSettingsSectionOpen
        {
            get { return _isSettingsSectionOpen; }
            set
            {
                _isSettingsSectionOpen = value;
                OnPropertyChanged("IsSettingsSectionOpen");
            }
        }

        /// <summary>
        /// Null clears the list, the options, the selected culture and the index. An empty list is
        /// ignored and the previous choice is kept. Otherwise the full option list is built once,
        /// and the current culture is kept if it is still available; if not, the first available
        /// culture is selected. Example: with en-US selected, setting [de-DE, en-US] keeps en-US,
        /// while setting [de-DE, fr-FR] switches to de-DE.
        /// </summary>
        public List<CultureInfo> AvailableCultureInfo
        {
            get { return _availableCultureInfo; }
            set
            {
                if (value == null)
                {
                    _availableCultureInfo = null;
                    AllCultureOptions = null;
                    CurrentSelectedCultureInfo = null;
                    CurrentSelectedCultureOptionIndex = -1;
                    return;
                }

                if (value.Count == 0)
                {
                    return;
                }

                _availableCultureInfo = value;
                if (AllCultureOptions == null)
                {
                    AllCultureOptions = NumberFormatParser.GetAllSupportedCultureInfo()
                                                          .Select(item => new CultureInfoOption(item))
                                                          .ToList();
                }

                if (CurrentSelectedCultureInfo != null && _availableCultureInfo.Contains(CurrentSelectedCultureInfo))
                {
                    // If the culture has no matching option, the index becomes -1 and
                    // CurrentSelectedCultureInfo keeps its old value.
                    CurrentSelectedCultureOptionIndex = FindCultureOptionIndex(CurrentSelectedCultureInfo);
                    return;
                }

                if (AvailableCultureInfo.Count > 0)
                {
                    CurrentSelectedCultureOptionIndex = FindCultureOptionIndex(AvailableCultureInfo[0]);
                    return;
                }

                CurrentSelectedCultureOptionIndex = -1;
            }
        }

        /// <summary>
        /// IndexOf compares against a newly built option, so a match depends on CultureInfoOption's
        /// equality. The result is -1 when the option list is null or nothing matches.
        /// </summary>
        private int FindCultureOptionIndex(CultureInfo culture)
        {
            int index = -1;
            if (AllCultureOptions != null)
            {
                index = AllCultureOptions.IndexOf(new CultureInfoOption(culture));
            }

            return index;
        }

        public List<CultureInfoOption> AllCultureOptions
        {
            get { return _allCultureOptions; }
            set
            {
                _allCultureOptions = value;
                OnPropertyChanged("AllCultureOptions");
            }
        }

        /// <summary>
        /// Raises no notification; it is normally written through
        /// CurrentSelectedCultureOptionIndex.
        /// </summary>
        public CultureInfo CurrentSelectedCultureInfo { get; set; }

        /// <summary>
        /// Usage is logged only when moving between two real choices: 3 to 5 logs, while -1 to 3
        /// and 3 to -1 do not. Negative values leave CurrentSelectedCultureInfo unchanged.
        /// </summary>
        public int CurrentSelectedCultureOptionIndex
        {
            get { return _currentSelectedCultureOptionIndex; }
            set
            {
                if (_currentSelectedCultureOptionIndex != value && _currentSelectedCultureOptionIndex != -1
                    && value != -1)
                {
                    // SDM-469: log "UseOtherCultureInfo" if we have changed it from an existing choice
                    UsageLogger.Log(SdmUsageEvent.UseOtherCultureInfo);
                }

                _currentSelectedCultureOptionIndex = value;
                OnPropertyChanged("CurrentSelectedCultureOptionIndex");
                if (value >= 0)
                {
                    // A non-negative value must be a valid index into AllCultureOptions.
                    CurrentSelectedCultureInfo = AllCultureOptions[value].CultureInfo;
                }
            }
        }

        /// <summary>
        /// Each read builds a new RelayCommand, whose CanExecute is re-evaluated on every requery.
        /// </summary>
        public ICommand SendToExcelCommand
        {
            get
            {
                return new RelayCommand(SendCurrentSelectionToExcel, CanSendToExcel);
            }
        }

        /// <summary>
        /// In free-select mode, when the formula builder is available, the command is enabled by a
        /// ready formula rather than by a text selection. In every other case it needs selected
        /// text.
        /// </summary>
        private bool CanSendToExcel()
        {
            if (IsInFreeSelectMode)
            {
                if (!SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaBuilderAvailable)
                {
                    return IsAnyTextRangeSelected;
                }

                return SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaReadyForSending;
            }

            return IsAnyTextRangeSelected;
        }


        /// <summary>
        /// Enabled through CanNavigateToPreviousElement; runs PreviousTable.
        /// </summary>
        public ICommand NavigateToPreviousCommand
        {
            get
            {
                return new RelayCommand(PreviousTable, () =>
                {
                    return CanNavigateToPreviousElement;
                });
            }
        }

        /// <summary>
        /// Enabled through CanNavigateToNextElement; runs NextTable.
        /// </summary>
        public ICommand NavigateToNextCommand
        {
            get
            {
                return new RelayCommand(NextTable, () =>
                {
                    return CanNavigateToNextElement;
                });
            }
        }

        /// <summary>
        /// When the current value is true, next is forced to true before the equality check, even
        /// if the value does not change. Example: with previous true and next false, setting
        /// previous to false leaves previous false and next true. Only a real change to this flag
        /// triggers a requery.
        /// </summary>
        protected bool CanNavigateToPreviousElement
        {
            get { return _canNavigateToPreviousElement; }
            set
            {
                if (_canNavigateToPreviousElement)
                {
                    _canNavigateToNextElement = true;
                }

                if (_canNavigateToPreviousElement == value)
                {
                    return;
                }

                _canNavigateToPreviousElement = value;
                CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <summary>
        /// Mirror of the setter above: a true current value first forces previous to true.
        /// </summary>
        public bool CanNavigateToNextElement
        {
            get { return _canNavigateToNextElement; }
            set
            {
                if (_canNavigateToNextElement)
                {
                    _canNavigateToPreviousElement = true;
                }

                if (_canNavigateToNextElement == value)
                {
                    return;
                }

                _canNavigateToNextElement = value;
                CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <summary>
        /// Sends with allTheWay set to true.
        /// </summary>
        protected void SendCurrentSelectionToExcel()
        {
            SendSource(true);
        }

        /// <summary>
        /// Culture guesses depend on the mode: table mode and free-select each ask the subclass,
        /// and view-only yields null, which leaves the current cultures untouched.
        /// </summary>
        protected void OnDocumentSelectionChanged()
        {
            try
            {
                var cultureInfo = GuessCultureFromCurrentSelection();
                if (cultureInfo != null)
                {
                    AvailableCultureInfo = cultureInfo;
                }

                OnPropertyChanged("SelectedText");
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to handle document selection changed event", ex);
            }
        }

        protected virtual void OnWorkloadFinished()
        {
            if (WorkloadFinished != null)
            {
                WorkloadFinished(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Decides whether NavigateLink runs at once or stores the request in NavigateLinkAction.
        /// </summary>
        protected abstract bool IsReadyForNavigatingLinks { get; }

        /// <summary>
        /// The progress bar is shown for the logging and the subclass move, and closes when the
        /// using block disposes it.
        /// </summary>
        public void NextTable()
        {
            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                UsageLogger.Log(SdmUsageEvent.NextTable);
                LogTableSearchUsage();
                NextTableImpl();
            }
        }

        public void PreviousTable()
        {
            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                UsageLogger.Log(SdmUsageEvent.PreviousTable);
                LogTableSearchUsage();
                PreviousTableImpl();
            }
        }

        public abstract void NextTableImpl();

        public abstract void PreviousTableImpl();

        /// <summary>
        /// When the subclass is not ready, the request is wrapped and stored; it runs only after
        /// the next DocumentChanged, and only if SupportsLinking is true.
        /// </summary>
        public void NavigateLink(LinkNavigateEventArgs args)
        {
            if (IsReadyForNavigatingLinks)
            {
                try
                {
                    NavigateLinkImpl(args);
                }
                catch (Exception ex)
                {
                    Logger.LogError("Failed to navigate to source", ex);
                }
            }
            else
            {
                // Replaces any request that was still pending.
                NavigateLinkAction = () =>
                {
                    try
                    {
                        NavigateLinkImpl(args);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError("Failed to navigate to source through callback", ex);
                    }
                };
            }
        }
        #endregion

        #region Abstract methods

        /// <summary>
        /// Any additional unhooking work before disposing
        /// </summary>
        protected abstract void UnhookEvents();

        public abstract ContextMenuViewModel ContextMenuViewModel { get; }

        public abstract bool IsInInputMode { get; }

        public abstract bool SupportsLinking { get; }

        public abstract bool IsAnyTextRangeSelected { get; }

        protected abstract void NavigateLinkImpl(LinkNavigateEventArgs args);

        protected abstract void HandleArrowKeyNavigate(KeyEventArgs e, bool isCtrlDown);

        protected abstract bool EnterColumnModeImpl();

        protected abstract bool EnterRowModeImpl();

        /// <summary>
        /// anyTablesFound decides which navigation flags EnterTableMode sets afterwards.
        /// </summary>
        protected abstract void EnterTableModeImpl(bool shouldTryWithFirstTable, out bool anyTablesFound);

        protected abstract void EnterFreeSelectModeImpl();

        protected abstract void EnterViewOnlyModeImpl();

        public abstract SourceWrapper GetSource(TextExtent block);

        public abstract void Paste();

        public abstract void Cut();

        public abstract void Copy();

        public abstract void CopyLink();

        public abstract bool HandleEnterKeyEvent();

        public abstract bool HandleCtrlEnterKeyEvent();

        public abstract bool HandleEscKeyEvent();

        /// <summary>
        /// Returning null keeps the current culture list; returning an empty list is ignored by the
        /// AvailableCultureInfo setter.
        /// </summary>
        protected abstract List<CultureInfo> GuessCultureUnderTableMode();

        protected abstract List<CultureInfo> GuessCultureUnderCellMode();

        /// <summary>
        /// Called only through SendSource, which blocks window activation during the call and
        /// catches any exception.
        /// </summary>
        protected abstract void SendSourceImpl(bool allTheWay);

        #endregion Abstract methods

        #region SendSource helpers

        protected SettingsViewModel Settings
        {
            get { return SdmWindowViewModel.Settings; }
        }

        protected SdmSourceApp SourceApp { get; set; }

        protected virtual void OnModeChanged(NavigationMode newMode)
        {
        }

        #region Key Events

        /// <summary>
        /// The key goes to the formula builder as an empty string plus its key value. Returning
        /// true marks the key as consumed; false lets other handlers process it.
        /// </summary>
        public bool HandleBackspaceDeleteKeyEvent(int keyValue)
        {
            if (SdmWindowViewModel.FormulaBuilderViewModel.ShouldSendToFormulaBuilder)
            {
                SdmWindowViewModel.FormulaBuilderViewModel.AppendChar(string.Empty, keyValue, false);
                return true;
            }

            return false;
        }

        #endregion Key Events

        #region Entering Modes

        /// <summary>
        /// Leaving table mode through this toggle goes to view-only, whereas setting IsInTableMode
        /// to false goes to free-select.
        /// </summary>
        public void ToggleTableMode(bool shouldShowSidePanelIfClosed = false)
        {
            if (IsInTableMode)
            {
                EnterViewOnlyMode(true);
            }
            else
            {
                EnterTableMode(true, shouldShowSidePanelIfClosed);
            }
        }

        /// <summary>
        /// Go into the Table selection mode, where the user can browse table by table. Ctrl-2
        /// </summary>
        public bool EnterTableMode(bool shouldTryWithFirstTable = true, bool shouldShowSidePanelIfClosed = false)
        {
            // Usage is logged before the work, even when no tables are found.
            UsageLogger.Log(SdmUsageEvent.EnterTableMode);

            LogTableSearchUsage();
            if (shouldShowSidePanelIfClosed)
            {
                SdmWindowViewModel.IsSidePanelOn = true;
            }

            bool anyTablesFound;
            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                EnterTableModeImpl(shouldTryWithFirstTable, out anyTablesFound);
                // The mode is set after the subclass work, so the notifications and OnModeChanged
                // see a finished table selection. It is set even when no table was found.
                CurrentNavigationMode = NavigationMode.TableSelect;

                if (!anyTablesFound)
                {
                    CanNavigateToNextElement = false;
                    CanNavigateToPreviousElement = false;
                }
                else
                {
                    CanNavigateToNextElement = true;
                    CanNavigateToPreviousElement = true;
                }
                CommandManager.InvalidateRequerySuggested();
            }

            // Focus returns to the viewer after the progress bar closes, so keyboard navigation
            // continues in the document.
            FocusOnDocumentViewer();

            return anyTablesFound;
        }

        /// <summary>
        /// Make the document allow selection Ctrl-3
        /// </summary>
        public void ToggleFreeSelectMode(bool shouldShowSidePanelIfClosed = false)
        {
            // Leaving free-select through this toggle goes to view-only.
            if (IsInFreeSelectMode)
            {
                EnterViewOnlyMode(true);
            }
            else
            {
                EnterFreeSelectMode(shouldShowSidePanelIfClosed);
            }
        }

        /// <summary>
        /// Make the document allow selection Ctrl-3
        /// </summary>
        public void EnterFreeSelectMode(bool shouldShowSidePanelIfClosed = false, bool shouldLogUsage = true)
        {
            // ViewerOnDocumentChanged passes false here so that automatic mode resets are not
            // counted as usage.
            if (shouldLogUsage)
            {
                UsageLogger.Log(SdmUsageEvent.EnterFreeSelectMode);
            }

            if (shouldShowSidePanelIfClosed)
            {
                SdmWindowViewModel.IsSidePanelOn = true;
            }

            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                EnterFreeSelectModeImpl();
                CurrentNavigationMode = NavigationMode.FreeSelect;
            }

            // Both flags are set after the progress scope; setting them in this order leaves both
            // true whatever their prior state.
            CanNavigateToNextElement = true;
            CanNavigateToPreviousElement = true;
        }

        /// <summary>
        /// Disable the document's selection capability
        /// </summary>
        public void EnterViewOnlyMode(bool shouldLogUsage = true)
        {
            // The navigation flags are left as they were.
            if (shouldLogUsage)
            {
                UsageLogger.Log(SdmUsageEvent.EnterViewOnlyMode);
            }

            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                EnterViewOnlyModeImpl();
                CurrentNavigationMode = NavigationMode.ViewOnly;
            }
        }

        /// <summary>
        /// Ctrl-4
        /// </summary>
        public bool EnterRowMode()
        {
            // Row mode is only tried from free-select mode; in any other mode the subclass is not
            // called and the result is false.
            return _currentNavigationMode == NavigationMode.FreeSelect && EnterRowModeImpl();
        }

        /// <summary>
        /// Ctrl-5
        /// </summary>
        public bool EnterColumnMode()
        {
            return _currentNavigationMode == NavigationMode.FreeSelect && EnterColumnModeImpl();
        }
        #endregion

        #region Culture resolution and other ICultureResolver methods

        /// <summary>
        /// Falls back to the invariant culture when no culture is selected.
        /// </summary>
        public CultureInfo ResolveCulture()
        {
            return CurrentSelectedCultureInfo ?? CultureInfo.InvariantCulture;
        }

        #endregion

        #region Document Viewer and focus related

        public void FocusOnDocumentViewer()
        {
            if (DocumentViewer == null)
            {
                return;
            }

            DocumentViewer.Focus();
        }

        public bool DoesDocumentViewerHasFocus()
        {
            return DocumentViewer != null && DocumentViewer.HasFocus();
        }

        /// <summary>
        /// Only the four arrow keys go to the subclass, and the result is whatever Handled value it
        /// set. Other keys return false without any call.
        /// </summary>
        public bool HandleArrowKeyEvent(KeyEventArgs e, bool isCtrlDown)
        {
            if (e.KeyCode == Keys.Right || e.KeyCode == Keys.Left || e.KeyCode == Keys.Up || e.KeyCode == Keys.Down)
            {
                HandleArrowKeyNavigate(e, isCtrlDown);
                return e.Handled;
            }

            return false;
        }
        #endregion

        #region Culture info guess

        private List<CultureInfo> GuessCultureFromCurrentSelection()
        {
            switch (_currentNavigationMode)
            {
                case NavigationMode.TableSelect:
                    return GuessCultureUnderTableMode();
                case NavigationMode.FreeSelect:
                    return GuessCultureUnderCellMode();
                default:
                    return null;
            }
        }
        #endregion

        /// <summary>
        /// Window activation is blocked while the subclass sends and is restored in finally even on
        /// failure. The return value is true only when SendSourceImpl completed without throwing.
        /// </summary>
        protected bool SendSource(bool allTheWay = false)
        {
            bool result = false;
            try
            {
                SdmWindowViewModel.ProhibitWindowActivation = true;
                SendSourceImpl(allTheWay);
                result = true;
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to send source", ex);
                result = false;
            }
            finally
            {
                SdmWindowViewModel.ProhibitWindowActivation = false;
            }

            return result;
        }

        /// <summary>
        /// Adds a keyword-search usage entry to each table action while that setting is on.
        /// </summary>
        private void LogTableSearchUsage()
        {
            if (Settings.ShouldSearchTableWithKeywords)
            {
                UsageLogger.Log(SdmUsageEvent.SearchTableWithKeywords);
            }
        }
        #endregion

        /// <summary>
        /// WorkloadFinished is raised once more before teardown. The subclass unhooks its events
        /// first, then this class removes its formula-builder handler and disposes the navigator
        /// and searcher before the base disposal.
        /// </summary>
        protected override void OnDispose()
        {
            OnWorkloadFinished();
            UnhookEvents();
            SdmWindowViewModel.FormulaBuilderViewModel.PropertyChanged -= FormulaBuilderViewModelOnPropertyChanged;
            _navigator?.Dispose();
            _searcher?.Dispose();
            base.OnDispose();
        }
    }
}
