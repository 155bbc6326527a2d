using System;
using System.Linq;
using System.Threading;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Threading;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.Controls;
using BelreVo.SDM.WPF.Events;
using BelreVo.SDM.WPF.KeyHandlers;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.WPF.Model.ViewModels;
using BelreVo.SDM.WPF.Utilities;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using SDMUtilities.Models;
using SDMUtilities.Properties;
using SDMUtilities.Utilities;
using Keys = System.Windows.Forms.Keys;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
    /// <summary>The view model for SdmWindow.</summary>
    public class SdmWindowViewModel : ViewModelBase
    {
        private readonly GlobalKeyHandler _globalKeyHandler;

        private bool _isSidePanelOn = true;

        private DocumentViewModel _activeDocument;

        private InformationBarViewModel _informationBarViewModel;

        private bool _isActionMenuOn;

        private bool _isFavoriteMenuOpen;

        private bool _isUrlBarFocused;

        private bool _shouldShowSearchToolBar;

        private bool _shouldShowFavoriteSection;

        private bool _isNavigating;

        private WindowStateControllerViewModel _windowStateControllerViewModel;

        /// <summary>
        /// The document whose viewer should regain focus when the window is activated again.
        /// </summary>
        private DocumentViewModel _documentViewModelToFocusOn;

        /// <summary>
        /// This window is in hidden mode when triggered with pre load processing queries.
        /// </summary>
        private bool _isInHiddenMode;

        /// <summary>The navigation stack manager.</summary>
        public readonly NavigationStackManager NavigationStackManager;

        /// <summary>
        /// Initializes a new instance of the <see cref="SdmWindowViewModel" /> class.
        /// </summary>
        public SdmWindowViewModel()
        {
            Documents = new EnhancedObservableCollection<DocumentViewModel>();
            FormulaBuilderViewModel = new FormulaBuilderViewModel(this);
            WindowStateControllerViewModel = new WindowStateControllerViewModel(this);
            InformationBarViewModel = new InformationBarViewModel(this);
            NavigationStackManager = new NavigationStackManager(this);
            NavigationStackManager.NavigationStackChanged += NavigationStackManagerOnNavigationStackChanged;
            _globalKeyHandler = new GlobalKeyHandler(this);
            InitializeHotkeyMappings();
            QuickActionContextMenu = new QuickActionContextMenu(HotkeyCommandCollection);
        }

        /// <summary>
        /// Gets the view model related to each tab.
        /// </summary>
        public FormulaBuilderViewModel FormulaBuilderViewModel { get; private set; }

        /// <summary>
        /// Gets the view model for window state bar.
        /// </summary>
        public WindowStateControllerViewModel WindowStateControllerViewModel
        {
            get => _windowStateControllerViewModel;
            private set
            {
                _windowStateControllerViewModel = value;
                OnPropertyChanged(nameof(WindowStateControllerViewModel));
            }
        }

        public SettingsViewModel Settings => AppEnvironment.Instance.SettingsViewModel;

        public FavoritesViewModel Favorites => AppEnvironment.Instance.FavoriteViewModel;

        /// <summary>
        /// Gets the view model that would be passed into information bar UI component.
        /// </summary>
        public InformationBarViewModel InformationBarViewModel
        {
            get => _informationBarViewModel;
            private set
            {
                _informationBarViewModel = value;
                OnPropertyChanged(nameof(InformationBarViewModel));
            }
        }

        /// <summary>
        /// This window is in hidden mode when triggered with pre load processing queries.
        /// </summary>
        public bool IsInHiddenMode
        {
            get => _isInHiddenMode;

            set
            {
                _isInHiddenMode = value;
                OnPropertyChanged(nameof(IsInHiddenMode));
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the left sidebar is open.
        /// </summary>
        public bool IsSidePanelOn
        {
            get => _isSidePanelOn;
            set
            {
                // Usage is logged only when the value changes; the property change is raised
                // either way.
                if (_isSidePanelOn != value)
                {
                    UsageLogger.Log(SdmUsageEvent.ClickLeftSidebar);
                }

                _isSidePanelOn = value;
                OnPropertyChanged(nameof(IsSidePanelOn));
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the favorite menu is open.
        /// </summary>
        public bool IsFavoriteMenuOpen
        {
            get => _isFavoriteMenuOpen;
            set
            {
                // Logged only on a false-to-true transition, so repeated opens while already open
                // are not counted.
                if (!_isFavoriteMenuOpen && value)
                {
                    // First access has been detected.
                    UsageLogger.Log(SdmUsageEvent.ClickFavoriteMenu);
                }

                _isFavoriteMenuOpen = value;
                OnPropertyChanged(nameof(IsFavoriteMenuOpen));

                // Opening the menu hides the favorite section; the two setters close each other,
                // and the recursion stops because each only closes the other when set to true.
                if (value)
                {
                    ShouldShowFavoriteSection = false;
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the favorite section should be shown.
        /// </summary>
        public bool ShouldShowFavoriteSection
        {
            get => _shouldShowFavoriteSection;
            set
            {
                if (!_shouldShowFavoriteSection && value)
                {
                    UsageLogger.Log(SdmUsageEvent.ClickFavoriteHideUnhideButton);
                }

                _shouldShowFavoriteSection = value;
                OnPropertyChanged(nameof(ShouldShowFavoriteSection));

                // Mirrors IsFavoriteMenuOpen: showing the section closes the menu, and setting
                // false there does not call back here.
                if (value)
                {
                    IsFavoriteMenuOpen = false;
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the URL bar is focused and should be requested to be focused.
        /// </summary>
        public bool IsUrlBarFocused
        {
            get => _isUrlBarFocused;
            set
            {
                _isUrlBarFocused = value;
                OnPropertyChanged(nameof(IsUrlBarFocused));
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the action menu is the active control.
        /// </summary>
        public bool IsActionMenuOn
        {
            get => _isActionMenuOn;
            set
            {
                if (!_isActionMenuOn && value)
                {
                    // First access has been detected.
                    UsageLogger.Log(SdmUsageEvent.ClickQuickActions);
                }

                _isActionMenuOn = value;
                OnPropertyChanged(nameof(IsActionMenuOn));
            }
        }

        public bool ProhibitWindowActivation { get; set; }

        /// <summary>
        /// Gets the view model for navigation helper
        /// </summary>
        public NavigationHistoryManager NavigationHistoryManager => NavigationHistoryManager.Instance;

        /// <summary>Gets the tab dictionary.</summary>
        public EnhancedObservableCollection<DocumentViewModel> Documents { get; private set; }

        /// <summary>
        /// Gets the view model for the first VisibleDocument.
        /// </summary>
        public DocumentViewModel ActiveDocument
        {
            get => _activeDocument;
            private set
            {
                // Raising the change with null first forces bindings to refresh even when the same
                // document is set again, since a change to the same reference is not seen as a
                // change.
                _activeDocument = null;
                OnPropertyChanged(nameof(ActiveDocument));
                _activeDocument = value;
                OnPropertyChanged(nameof(ActiveDocument));
                OnPropertyChanged(nameof(AnyActiveDocument));
                OnPropertyChanged(nameof(IsLinkingEnabled));
                // Command availability depends on the active document, so WPF is asked to re-query
                // every CanExecute after the swap.
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public bool AnyActiveDocument => ActiveDocument != null;

        public bool IsLinkingEnabled => AnyActiveDocument && ActiveDocument.SupportsLinking;

        /// <summary>
        /// Gets a value indicating whether or not the view model is the active view model.
        /// </summary>
        public bool IsActiveViewModel => AppEnvironment.Instance.GetWindowFromViewModel(this) ==
                                         AppEnvironment.Instance.ActiveWindow;

        /// <summary>
        /// Gets the icommand for window deactivated
        /// </summary>
        public ICommand WindowDeactivatedCommand => new RelayCommand(OnWindowDeactivated);

        /// <summary>
        /// Gets the icommand for window activated
        /// </summary>
        public ICommand WindowActivatedCommand => new RelayCommand(OnWindowActivatedCommand);

        /// <summary>
        /// Gets the icommand for Go Button
        /// </summary>
        public ICommand UrlTextBoxEnterCommand => new RelayCommand(o => NavigateToUrl(o as string, false, true));

        /// <summary>Gets the icommand for Open file</summary>
        public ICommand OpenFileCommand => new RelayCommand(o =>
        {
            var file = FileSystemHelper.ChooseHtmlPdfFile(AppEnvironment.Instance.GetWindowFromViewModel(this));
            if (!string.IsNullOrEmpty(file))
            {
                UsageLogger.Log(SdmUsageEvent.HotkeyBrowseFile);
                NavigateToUrl(file, false, true);
            }
        });

        /// <summary>
        /// Gets the command for saving current page to xml.
        /// </summary>
        public ICommand SaveCurrentPageToXmlCommand => new RelayCommand(o =>
        {
            try
            {
                // With no parameter the output falls back to a fixed folder.
                var outputPath = o as string ?? @"C:\SandBox";
                (ActiveDocument as PdfiumDocumentViewModel)?.SaveFirstPageToXml(outputPath);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        });

        /// <summary>
        /// Gets the command for poc pdf page manipulationDebug.
        /// </summary>
        public ICommand HighlightAllRectOnFirstVisiblePage => new RelayCommand(o =>
        {
            try
            {
                (ActiveDocument as PdfiumDocumentViewModel)?.HighlightAllRectOnFirstVisiblePage();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        });

        /// <summary>Gets the icommand for Navigate to previous page</summary>
        public ICommand NavigateBackCommand => new RelayCommand(NavigateBack, CanNavigateBack);

        /// <summary>Gets the icommand for Navigate to next page</summary>
        public ICommand NavigateForwardCommand => new RelayCommand(NavigateForward, CanNavigateForward);

        /// <summary>
        /// Gets the icommand for opening a bookmark in a new tab
        /// </summary>
        public ICommand OpenFavoriteEntryInNewTabCommand => new RelayCommand(OpenFavoriteEntryInNewTab);

        /// <summary>
        /// Gets the icommand for opening a bookmark in a new window
        /// </summary>
        public ICommand OpenFavoriteEntryInNewWindowCommand => new RelayCommand(OpenFavoriteEntryInNewWindow);

        /// <summary>
        /// Gets the icommand for Open setting button click
        /// </summary>
        public ICommand OpenSettingsCommand => new RelayCommand(OpenSettings);

        /// <summary>
        /// Gets the icommand for Open Left Sidebar button click
        /// </summary>
        public ICommand ToggleSidePanelCommand => new RelayCommand(ToggleSidePanel);

        /// <summary>
        /// Gets the icommand for Toggle Favorite Panel button click
        /// </summary>
        public ICommand ToggleFavoriteSectionCommand => new RelayCommand(ToggleFavoriteSection);

        /// <summary>
        /// Gets the icommand for create New Tab button click
        /// </summary>
        public ICommand CreateNewTabCommand => new RelayCommand(CreateNewTab);

        /// <summary>
        /// Gets the icommand for create New Window button click
        /// </summary>
        public ICommand CreateNewWindowCommand => new RelayCommand(CreateNewWindow);

        /// <summary>
        /// Gets the icommand for Build Formula button click
        /// </summary>
        public ICommand ToggleFormulaBuilderCommand => new RelayCommand(ToggleFormulaBuilder, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Search Button click
        /// </summary>
        public ICommand ToggleSearchModeCommand => new RelayCommand(ToggleSearchMode, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Export Table
        /// </summary>
        public ICommand ToggleTableModeCommand => new RelayCommand(ToggleTableMode, CanEnterTableMode);

        /// <summary>
        /// Gets the icommand for Export text.
        /// </summary>
        public ICommand ToggleFreeSelectModeCommand =>
            new RelayCommand(ToggleFreeSelectMode, CanEnterFreeSelectMode);

        /// <summary>
        /// Gets the icommand for Close Current Tab button click
        /// </summary>
        public ICommand CloseActiveDocumentCommand => new RelayCommand(CloseActiveDocument, CanExecuteTabCommand);

        /// <summary>
        /// Gets the icommand for Print button click
        /// </summary>
        public ICommand PrintActiveDocumentCommand => new RelayCommand(PrintActiveDocument, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Save Current Page button click
        /// </summary>
        public ICommand SaveActiveDocumentAsCommand =>
            new RelayCommand(SaveActiveDocumentAs, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Refresh button click
        /// </summary>
        public ICommand RefreshActiveDocumentCommand =>
            new RelayCommand(RefreshActiveDocument, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Toggle Favorites Menu button click
        /// </summary>
        public ICommand ToggleFavoriteMenuCommand => new RelayCommand(ToggleFavoriteMenu, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Return To Search button click
        /// </summary>
        public ICommand NavigateToHomePageCommand => new RelayCommand(() => NavigateToHomePage(true), CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for Toggle Quick Action Context Menu
        /// </summary>
        public ICommand ToggleQuickActionMenuCommand => new RelayCommand(ToggleQuickActionMenu);

        /// <summary>
        /// Gets the icommand for launch help menu
        /// </summary>
        public ICommand LaunchHelpCommand => new RelayCommand(LaunchHelp);

        /// <summary>
        /// Gets the icommand for focus on the url bar.
        /// </summary>
        public ICommand FocusOnUrlBarCommand => new RelayCommand(FocusOnUrlBar);

        /// <summary>
        /// Gets the icommand for navigate to previous tab.
        /// </summary>
        public ICommand NavigateToPrevTabCommand => new RelayCommand(NavigateToPrevTab, CanExecuteTabCommand);

        /// <summary>
        /// Gets the icommand for navigate to next tab.
        /// </summary>
        public ICommand NavigateToNextTabCommand => new RelayCommand(NavigateToNextTab, CanExecuteTabCommand);

        /// <summary>
        /// Gets the icommand for close current window.
        /// </summary>
        public ICommand CloseCurrentWindowCommand => new RelayCommand(CloseCurrentWindow);

        /// <summary>
        /// Gets the icommand for set current document as home page.
        /// </summary>
        public ICommand SetCurrentDocumentAsHomepageCommand => new RelayCommand(SetCurrentDocumentAsHomepage, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for select recently used navigation item.
        /// </summary>
        public ICommand SelectNavigationHistoryCommand => new RelayCommand(SelectNavigationHistory);

        /// <summary>
        /// Gets the icommand for toggle focus between content area and doc viewer.
        /// </summary>
        public ICommand ToggleFocusCommand => new RelayCommand(ToggleFocus);

        /// <summary>
        /// Gets the icommand for Toggle export settings open/close.
        /// </summary>
        public ICommand ToggleExportSettingsCommand => new RelayCommand(ToggleExportSettings, CanExecuteDocBasedCommand);

        /// <summary>
        /// Gets the icommand for closing this window
        /// </summary>
        public ICommand CloseWindowCommand => new RelayCommand(() => WindowStateControllerViewModel.CloseWindowCommand.Execute(null));

        /// <summary>Gets the underlying contextual menu.</summary>
        public QuickActionContextMenu QuickActionContextMenu { get; private set; }

        /// <summary>
        /// Gets the quick action command collection.
        /// </summary>
        /// <remarks>These collection are also used to specify default hotkeys.</remarks>
        public readonly HotkeyCommandCollection HotkeyCommandCollection = new HotkeyCommandCollection();

        /// <inheritdoc />
        public override void Dispose()
        {
            // The global key handler is disposed before the base class.
            _globalKeyHandler.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Navigate to a link.
        /// </summary>
        /// <param name="base64EncodedLinkParameter">The link string.</param>
        public void NavigateToSdmLink(string base64EncodedLinkParameter)
        {
            NavigateToSdmLink(new LinkNavigateEventArgs(base64EncodedLinkParameter));
        }

        /// <summary>
        /// Action to trigger navigate link with a determined document entity
        /// </summary>
        /// <param name="documentDefinition">The source document.</param>
        /// <param name="shouldReuseDocument">Determine whether an existing view model should be used.</param>
        /// <param name="shouldReuseTab">Determines whether the new view model should replace the existing one in the UI.</param>
        public DocumentViewModel NavigateToDocumentDefinition(IDocumentDefinition documentDefinition,
            bool shouldReuseDocument = false, bool shouldReuseTab = false)
        {
            try
            {
                if (documentDefinition == null)
                {
                    Logger.LogWarning("Null document definition has been passed in. Cancelling navigation.");
                    return null;
                }

                // An SYVAREL link that launches externally ends navigation here; if the launch fails
                // it falls through and is opened as an ordinary document.
                if (documentDefinition.Url.IsSyvarelLink())
                {
                    Logger.LogInfo("Caught SYVAREL navigation request.");
                    if (documentDefinition.Url.LaunchSyvarelLink())
                    {
                        return null;
                    }
                }

                // Saving it to last opened.
                if (documentDefinition.IsLocal)
                {
                    LastOpenedLocalFiles.Instance.RecordDocument(documentDefinition);
                }

                DocumentViewModel vm;
                // Without a session a BelreVo document cannot be opened, so the window is sent to
                // the home page with a warning and no view model is returned.
                if (documentDefinition.IsBelreVoDoc && !Authenticator.TryEstablishSession())
                {
                    try
                    {
                        NavigateToUrl(Settings.HomepageAddress, true, false);
                        AppEnvironment.Instance.ShowMessage(Resource.UnableOpenDocument,
                            SdmInfoBarType.Warning);
                        return null;
                    }
                    catch (Exception e)
                    {
                        Logger.LogError("Error happened while redirecting to the homepage", e);
                        return null;
                    }
                }

                // Would reuse exiting view model if desired:
                if (shouldReuseDocument &&
                    LinkingHelper.AnyDocumentViewModelMatchesDocumentLocation(Documents, documentDefinition, out vm))
                {
                    ActivateDocument(vm);
                    return vm;
                }

                
                vm = DocumentViewModel.CreateDocumentViewModel(documentDefinition, this, shouldReuseTab);
                // The progress bar is asked for before the null check, so it is also called with a
                // null view model.
                AppEnvironment.Instance.ShowAsyncProgressBar(vm);
                if (vm != null)
                {
                    // A tab is replaced only when one is active; with no active document a new tab
                    // is added even if reuse was requested.
                    if (ActiveDocument != null && shouldReuseTab)
                    {
                        ReplaceActiveDocument(vm);
                    }
                    else
                    {
                        AddDocument(vm);
                    }

                    ActiveDocument = vm;
                    return vm;
                }

                return null;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to navigate to document definition", e);
                return null;
            }
        }

        /// <summary>
        /// Navigates to a URL
        /// </summary>
        /// <param name="url">The address to navigate to</param>
        /// <param name="shouldReuseDocument">A bool indicating whether or not to reuse a given view model (if back, forward, etc.)</param>
        /// <param name="shouldReuseTab">A bool indicating whether or not to reuse a tab (for back, forward, etc...)</param>
        public DocumentViewModel NavigateToUrl(string url, bool shouldReuseDocument = false, bool shouldReuseTab = true)
        {
            // Debug address-bar commands are checked first; a handled one never reaches normal
            // navigation.
            if (TryToHandleTestQuery(url))
            {
                return null;
            }
            return NavigateToDocumentDefinition(DocumentDefinitionHelper.GetDocumentDefinitionFromUrl(url),
                shouldReuseDocument, shouldReuseTab);
        }
        
        /// <summary>
        /// Replace the active document (if there is one) with another document
        /// </summary>
        /// <param name="newDocument"></param>
        public void ReplaceActiveDocument(DocumentViewModel newDocument)
        {
            this.ReplaceDocument(ActiveDocument, newDocument);
        }

        public void ReplaceDocument(DocumentViewModel oldDocument, DocumentViewModel newDocument)
        {
            // Replacing a document with itself is a no-op, so the old instance is never disposed
            // while still in use.
            if (oldDocument == newDocument) return;

            AppEnvironment.Instance.ShowAsyncProgressBar(newDocument);
            // Runs before the replace so ActiveDocument is cleared while the old document is still
            // in the collection.
            OnDocumentBeingRemoved(oldDocument);
            if (Documents.Replace(oldDocument, newDocument))
            {
                ActiveDocument = newDocument;
                // The old document is disposed only after a successful replace; on failure it
                // stays undisposed, though ActiveDocument may already have been cleared above.
                oldDocument.Dispose();
            }
            else
            {
                Logger.LogWarning("Replacing document failed. The new document will not be set as active doc.");
            }
        }
        
        /// <summary>
        /// Activates a DocumentViewModel (used by the tab system when a tab is selected)
        /// </summary>
        /// <param name="document">The document to activate</param>
        public void ActivateDocument(DocumentViewModel document)
        {
            // Only documents in this window can become active; others are logged and ignored.
            if (!Documents.Contains(document))
            {
                Logger.LogError("Can't find document in the documents collection. Consider logic error.");
                return;
            }

            ActiveDocument = document;
        }

        /// <summary>
        /// Navigate for to link. Could result in a new document creation/existing document reuse/ Viewer reset
        /// </summary>
        /// <param name="linkArgs">The argument that guide the navigation.</param>
        public void NavigateToSdmLink(LinkNavigateEventArgs linkArgs)
        {
            // All link handling is marshalled to the main dispatcher because it touches view model
            // state bound to the UI.
            SDMUtilities.Utilities.AppEnvironment.InvokeOnMainDispatcher(() =>
            {
                try
                {
                    // A preload request only switches to hidden mode and returns without
                    // navigating or activating the window.
                    if (linkArgs.IsPreload)
                    {
                        IsInHiddenMode = true;
                        AppEnvironment.Instance.IsInPreloadProcess = true;
                        return;
                    }

                    AppEnvironment.Instance.IsInPreloadProcess = false;
                    IsInHiddenMode = false;

                    switch (linkArgs.Navigate)
                    {
                        case LinkNavigateEventArgs.Destination.Link:
                            TryNavigateLinkTypeLinkArgs(linkArgs);
                            break;
                        case LinkNavigateEventArgs.Destination.Url:
                            TryNavigateUrlTypeLinkArgs(linkArgs);
                            break;
                        case LinkNavigateEventArgs.Destination.Homepage:
                            // The home page is opened only for an empty window, so existing tabs
                            // are not replaced.
                            if (Documents.Count == 0) NavigateToHomePage(false);
                            break;
                    }

                    // Reached for every destination type, including a homepage request on a window
                    // that already has tabs.
                    AppEnvironment.Instance.ActivateSdmWindow(this);
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to navigate LinkNavigateEventArgs", e);
                }
            });
        }

        public void TryNavigateUrlTypeLinkArgs(LinkNavigateEventArgs args)
        {
            try
            {
                var document = NavigateToNavigationArgs(args);
                if (document != null && args.HasPageScrollZoomArgs)
                {
                    document.NavigateLink(args);
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to navigate Url type LinkNavigateEventArgs", e);
            }
        }

        /// <summary>
        /// Would create a new Document View Model and load the content.
        /// </summary>
        /// <param name="args">The linking arguments</param>
        public void TryNavigateLinkTypeLinkArgs(LinkNavigateEventArgs args)
        {
            // Reentrancy guard: a link arriving while one is being processed on the dispatcher is
            // dropped, not queued. The flag is reset in finally, so an exception does not leave it
            // stuck.
            if(_isNavigating)
            {
                return;
            }
            try
            {
                _isNavigating = true;
                var source = args.GetSource();
                if (source == null)
                {
                    Logger.LogWarning("Failed to obtain source while navigation args is Link type. Cancelling the navigation.");
                    return;
                }

                // Empty source should already be filtered out when link args are created.
                if (source.DocDefn == null)
                {
                    Logger.LogWarning("Empty Doc Defn detected. Cancelling the navigation.");
                    return;
                }

                // Would reuse exiting view model if desired:
                if (LinkingHelper.AnyDocumentViewModelMatchesDocDefnLocation(Documents, source.DocDefn, out var vm))
                {
                    ActivateDocument(vm);
                    vm.NavigateLink(args);
                }
                else
                {
                    var document = NavigateToNavigationArgs(args);
                    if (document == null)
                    {
                        Logger.LogDebug(
                            "Failed to create document view model. Further linking navigation will be cancelled.");
                        return;
                    }

                    document.NavigateLink(args);
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to navigate Link type LinkNavigateEventArgs", e);
            }
            finally
            {
                _isNavigating = false;
            }
        }

        /// <summary>
        /// Event handler for when the UI is bound.
        /// </summary>
        public event GenericEventHandler<SdmWindowViewModel, IWindowAbstraction> BoundToUI;

        /// <summary>
        /// Function to "trigger" an event which indicates that the UI is bound
        /// </summary>
        /// <param name="windowRef"></param>
        public void NotifyBoundToUi(IWindowAbstraction windowRef)
        {
            if (BoundToUI != null)
            {
                BoundToUI(this, windowRef);
            }
        }

        /// <summary>
        /// Closes the current window.
        /// </summary>
        public void OnWindowClosing()
        {
            // Might only have a certain amount of documents after preload processing.
            try
            {
                // Bounded loop: each pass closes the active document, but a close that fails or
                // leaves ActiveDocument set would otherwise spin forever. Twice the document count
                // is the cap, e.g. 3 tabs allow at most 6 passes.
                var attempts = Documents.Count * 2;
                while (ActiveDocument != null && attempts-- > 0)
                {
                    // Passing true skips the "last tab closes the window" branch, which would
                    // otherwise re-enter window closing.
                    CloseDocument(ActiveDocument, true);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }
        
        private void NavigationStackManagerOnNavigationStackChanged(object sender, EventArgs eventArgs)
        {
            // Back and forward availability depends on the stack, so commands are re-queried on
            // each change.
            CommandManager.InvalidateRequerySuggested();
        }

        /// <Remarks>Make sure that sdm app will bring focus back to the last document viewer on focus once more.</Remarks>
        private void OnWindowActivatedCommand()
        {
            try
            {
                if (ProhibitWindowActivation)
                {
                    return;
                }

                // A saved focus target only applies when this window is the active one; otherwise
                // it is dropped.
                if (!IsActiveViewModel)
                {
                    _documentViewModelToFocusOn = null;
                }
                else
                {
                    if (_documentViewModelToFocusOn != null)
                    {
                        // Posted at Background priority so it runs after the activation work
                        // already queued on the dispatcher.
                        SDMUtilities.Utilities.AppEnvironment.BeginInvokeOnMainDispatcher(_documentViewModelToFocusOn.FocusOnDocumentViewer,
                            DispatcherPriority.Background);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError("failed to handle window activated event. keyboard may not work at document level.", e);
            }
        }

        private void OnWindowDeactivated()
        {
            try
            {
                // Only the active window records which document had focus, for
                // OnWindowActivatedCommand to restore later.
                if (IsActiveViewModel == false)
                {
                    return;
                }

                if (ActiveDocument != null && ActiveDocument.DoesDocumentViewerHasFocus())
                {
                    _documentViewModelToFocusOn = ActiveDocument;
                }
            }
            catch (Exception e)
            {
                Logger.LogError("failed to handle window deactivated event. keyboard may not work at document level.",
                    e);
            }
        }

        private void OnDocumentBeingRemoved(DocumentViewModel document)
        {
            // Clears a pending focus target that would otherwise point at a closed document.
            document.OnDocumentWillClose();
            if (document == _documentViewModelToFocusOn)
            {
                _documentViewModelToFocusOn = null;
            }
            DeactivateDocument(document);
        }

        /// <summary>
        /// Navigate to viewer with navigation args
        /// </summary>
        /// <param name="args">The navigation arg</param>
        /// <returns>The document view model</returns>
        private DocumentViewModel NavigateToNavigationArgs(LinkNavigateEventArgs args)
        {
            // Would try to initialize argument and activate view model.
            var def = DocumentDefinitionHelper.GetDocumentDefinitionFromNavigationEventArgs(args);
            if (def == null)
            {
                Logger.LogWarning("Failed to obatin doc def from link args. Navigation cancelled.");
                return null;
            }

            var document = NavigateToDocumentDefinition(def, true, false);
            if (document != null)
            {
                // The mode is set only after the document is created or reused; a null result
                // skips it.
                document.InitialMode = args.DefaultNavigationMode;
            }

            return document;
        }

        /// <summary>
        /// Closes a DocumentViewModel
        /// </summary>
        /// <param name="document">The document</param>
        /// <param name="windowClosing">This argument is set to true when each document in the window is closing before the window closes to avoid a recursive close logic</param>
        public void CloseDocument(DocumentViewModel document, bool windowClosing = false)
        {
            try
            {
                // Closing the last tab outside window shutdown closes the whole window instead of
                // leaving it empty; the removal below does not run in that case.
                if (!windowClosing && Documents.Count == 1)
                {
                    WindowStateControllerViewModel.CloseWindowCommand.Execute(null);
                    return;
                }

                UsageLogger.Log(SdmUsageEvent.ClickCloseTab);
                // Must run before Remove: DeactivateDocument only clears ActiveDocument while the
                // document is still in the collection.
                OnDocumentBeingRemoved(document);
                // Absence is only logged; removal and disposal still go ahead.
                if (!Documents.Contains(document))
                {
                    Logger.LogError("Can't find document in the documents collection. Consider logic error.");
                }

                Documents.Remove(document);
                document.Dispose();
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to close document", e);
            }
        }

        private void InitializeHotkeyMappings()
        {
            // Order sets the order in the quick action menu; separators mark groups there. Ctrl+E
            // and Ctrl+Shift+E are kept apart only by the Shift modifier, as are
            // Ctrl+T/Ctrl+Shift+T and Ctrl+S/Ctrl+Shift+S.
            object[] commandPackages =
            {
                new HotkeyCommand(Keys.R, Keys.Control, RefreshActiveDocumentCommand, "Refresh", true),
                new HotkeyCommand(Keys.D, Keys.Control, ToggleFavoriteMenuCommand, "Add to Bookmarks", true),
                new HotkeyCommand(Keys.B, Keys.Control, ToggleFavoriteSectionCommand, "Expand/Collapse Bookmarks", true),
                new HotkeyCommandSeperator(),
                new HotkeyCommand(Keys.O, Keys.Control, OpenFileCommand, "Open File", true),
                new HotkeyCommand(Keys.S, Keys.Control, SaveActiveDocumentAsCommand, "Save As", true),
                new HotkeyCommand(Keys.P, Keys.Control, PrintActiveDocumentCommand, "Print", true),
                new HotkeyCommandSeperator(),
                new HotkeyCommand(Keys.T, Keys.Control, CreateNewTabCommand, "Create New Tab", true),
                new HotkeyCommand(Keys.N, Keys.Control, CreateNewWindowCommand, "Open New Window", true),
                new HotkeyCommand(Keys.W, Keys.Control, CloseActiveDocumentCommand, "Close Tab", true),
                new HotkeyCommand(Keys.E, Keys.Control, ToggleSidePanelCommand, "Expand/Collapse Left-hand Pane", true),
                new HotkeyCommandSeperator(),
                new HotkeyCommand(Keys.E, Keys.Control, Keys.Shift, ToggleFreeSelectModeCommand, "Export Text/Number Mode", true),
                new HotkeyCommand(Keys.T, Keys.Control, Keys.Shift, ToggleTableModeCommand, "Export Table Mode", true),
                new HotkeyCommand(Keys.F, Keys.Control, ToggleSearchModeCommand, "Turn Search Mode On/Off", true),
                new HotkeyCommand(Keys.F2, Keys.Alt, ToggleFormulaBuilderCommand, "Turn Build a Formula On/Off", true),
                new HotkeyCommandSeperator(),
                new HotkeyCommand(Keys.I, Keys.Alt, OpenSettingsCommand, "User Preferences", true),
                new HotkeyCommand(Keys.F1, LaunchHelpCommand, "Help", true),
                new HotkeyCommand(Keys.H, Keys.Control, NavigateToHomePageCommand, "Open the home page", false),
                new HotkeyCommand(Keys.J, Keys.Control, ToggleQuickActionMenuCommand, "Toggle Quick Action", false),
                new HotkeyCommand(Keys.D, Keys.Alt, FocusOnUrlBarCommand, "Focus on Url Bar", false),
                new HotkeyCommand(Keys.L, Keys.Control, FocusOnUrlBarCommand, "Focus on Url Bar", false),
                new HotkeyCommand(Keys.F6, FocusOnUrlBarCommand, "Focus on Url Bar", false),
                new HotkeyCommand(Keys.Prior, Keys.Control, NavigateToPrevTabCommand, "Navigate to previous tab", false),
                new HotkeyCommand(Keys.Next, Keys.Control, NavigateToNextTabCommand, "Navigate to next tab", false),
                new HotkeyCommand(Keys.Left, Keys.Alt, NavigateBackCommand, "Navigate Back", false),
                new HotkeyCommand(Keys.Right, Keys.Alt, NavigateForwardCommand, "Navigate Forward", false),
                new HotkeyCommand(Keys.Q, Keys.Control, ToggleFocusCommand, "Toggle Focus", false),
                new HotkeyCommand(Keys.S, Keys.Control, Keys.Shift, ToggleExportSettingsCommand, "Toggle Export Settings", false),
                new HotkeyCommand(Keys.F4, Keys.Alt, CloseWindowCommand, "Close Window", true)
            };
            foreach (var o in commandPackages)
            {
                // Entries that are neither commands nor separators are skipped silently.
                if (o is HotkeyCommand)
                {
                    HotkeyCommandCollection.RegisterCommand((o as HotkeyCommand)!);
                }
                else if (o is HotkeyCommandSeperator)
                {
                    HotkeyCommandCollection.AddSeperator((o as HotkeyCommandSeperator)!);
                }
            }
        }

        private void DeactivateDocument(DocumentViewModel document)
        {
            if (!Documents.Contains(document))
            {
                Logger.LogError("Can't find document in the documents collection. Consider logic error.");
                return;
            }

            // Removing a background tab leaves the active document unchanged.
            if (document != ActiveDocument)
            {
                return;
            }

            ActiveDocument = null;
        }

        private void AddDocument(DocumentViewModel document)
        {
            AppEnvironment.Instance.ShowAsyncProgressBar(document);
            Documents.Add(document);
        }

        /// <summary>
        /// Would treat the command if the command (as url) is an sdm defined test query.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <returns>If the command is a test query.</returns>
        private bool TryToHandleTestQuery(string command)
        {
            try
            {
                if (!DebugSettings.ShouldEnableAddressBarDebugging)
                {
                    return false;
                }

                // Defaults to true so any handled case reports that the text was a test query;
                // only the default branch and guard returns set false.
                var result = true;
                // Format: -command-parameter
                // Examples: -enterFreeMode
                //           -exportPageXml-c:\Temp
                var commandSegments = command.Split(new[] { "-" }, StringSplitOptions.RemoveEmptyEntries);
                switch (commandSegments[0].ToLower())
                {
                    case "enterfreemode":
                        if (ActiveDocument == null)
                        {
                            return false;
                        }

                        ActiveDocument.EnterFreeSelectMode(false, false);
                        break;
                    case "highlightrects":
                        HighlightAllRectOnFirstVisiblePage.Execute(null);
                        break;
                    case "exportpagexml":
                        SaveCurrentPageToXmlCommand.Execute(commandSegments.Length > 1 ? commandSegments[1] : null);
                        break;
                    case "highlightlines":
                        if (ActiveDocument is not PdfiumDocumentViewModel pdfium)
                        {
                            return false;
                        }

                        pdfium.ShowLines();
                        break;
                    case "testpdftablexml":
                        if (ActiveDocument is not PdfiumDocumentViewModel pdfiumDocumentViewModel)
                        {
                            return false;
                        }

                        pdfiumDocumentViewModel.TestTableXml();
                        break;
                    case "openfile":
                        if (ActiveDocument is not PdfiumDocumentViewModel pdfiumVm)
                        {
                            return false;
                        }

                        // Requires a second segment; "-openfile" alone throws and is caught,
                        // returning false.
                        var path = commandSegments[1];
                        // should not refresh on explicit call.
                        pdfiumVm.TestOpenFile(path);
                        break;
                    case "rotateclockwise":
                        (ActiveDocument as PdfiumDocumentViewModel)!.RotateClockwise();
                        break;
                    case "rotatecounterclockwise":
                        (ActiveDocument as PdfiumDocumentViewModel)!.RotateCounterClockwise();
                        break;
                    case "zoomin":
                        (ActiveDocument as PdfiumDocumentViewModel)!.ZoomIn();
                        break;
                    case "zoomout":
                        (ActiveDocument as PdfiumDocumentViewModel)!.ZoomOut();
                        break;
                    default:
                        result = false;
                        break;
                }

                return result;
            }
            catch (Exception e)
            {
                // Any failure, including a null command, makes the text be treated as not a test
                // query, so it is not handled here.
                Logger.LogWarning("Failed to handle test query", e);
                return false;
            }
        }

        private void OpenFavoriteEntryInNewTab(object o)
        {
            UsageLogger.Log(SdmUsageEvent.ClickOpenMenuBookmarkInNewTab);
            // Usage is logged even when the parameter is not a favorite node.
            if (o is not FavoriteTreeNode node)
            {
                Logger.LogWarning("Invalid command parameter");
                return;
            }

            node.OpenInNewTab();
        }

        private void OpenFavoriteEntryInNewWindow(object o)
        {
            UsageLogger.Log(SdmUsageEvent.ClickOpenMenuBookmarkInNewWindow);
            if (o is not FavoriteTreeNode node)
            {
                Logger.LogWarning("Invalid command parameter");
                return;
            }

            node.OpenInNewWindow();
        }

        private void OpenSettings(object o)
        {
            UsageLogger.Log(SdmUsageEvent.ClickSettings);
            var settingsControl = new SettingsWindow(AppEnvironment.Instance.ActiveWindow);
            settingsControl.ShowDialog();
        }

        public void NavigateToHomePage(bool shouldLogUsage)
        {
            if (shouldLogUsage)
            {
                UsageLogger.Log(SdmUsageEvent.ClickHome);
            }
            NavigateToUrl(Settings.HomepageAddress, false, true);
        }

        private void ToggleFavoriteMenu()
        {
            // Logged before toggling, so only opening is counted.
            if (!IsFavoriteMenuOpen)
            {
                UsageLogger.Log(SdmUsageEvent.HotkeyBookmark);
            }
            IsFavoriteMenuOpen = !IsFavoriteMenuOpen;
            // Moves focus off the document viewer to the window so the menu can take keyboard
            // input.
            if (ActiveDocument != null && ActiveDocument.DoesDocumentViewerHasFocus())
            {
                AppEnvironment.Instance.GetWindowFromViewModel(this).Focus();
            }
        }

        /// <summary>Refresh the current view.</summary>
        private void RefreshActiveDocument()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyRefresh);
            ActiveDocument.RefreshDocument();
        }

        /// <summary>
        /// Saves the active document.
        /// </summary>
        private void SaveActiveDocumentAs()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeySaveAs);
            ActiveDocument.SaveAs();
        }

        /// <summary>
        /// Prints the current document with the help of our partial/full printing solution.
        /// </summary>
        private void PrintActiveDocument()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyPrint);
            ActiveDocument.Print();
        }

        private void CloseActiveDocument()
        {
            CloseDocument(ActiveDocument);
        }

        private void ToggleFreeSelectMode()
        {
            ActiveDocument.ToggleFreeSelectMode(true);
        }

        private void ToggleTableMode()
        {
            ActiveDocument.ToggleTableMode(true);
        }

        /// <summary>
        /// Document commands need a fully initialized viewer that supports linking; tab commands
        /// below drop the linking requirement.
        /// </summary>
        private bool CanExecuteDocBasedCommand()
        {
            return AnyActiveDocument 
                   && ActiveDocument.IsViewerFullyInitialized
                   && ActiveDocument.SupportsLinking;
        }

        private bool CanExecuteTabCommand()
        {
            return AnyActiveDocument && ActiveDocument.IsViewerFullyInitialized;
        }

        private void ToggleSearchMode()
        {
            ActiveDocument?.ShowFindDialog();
        }

        private void ToggleFormulaBuilder()
        {
            // Turning the builder on also forces free select mode and an open side panel; turning
            // it off changes neither.
            FormulaBuilderViewModel.IsFormulaBuilderAvailable = !FormulaBuilderViewModel.IsFormulaBuilderAvailable;

            // Formula builder should always be on free select mode.
            if (FormulaBuilderViewModel.IsFormulaBuilderAvailable && !ActiveDocument.IsInFreeSelectMode)
            {
                ActiveDocument.EnterFreeSelectMode(true, true);
            }

            // Formula builder should always make the Left Sidebar visible.
            if (!IsSidePanelOn && FormulaBuilderViewModel.IsFormulaBuilderAvailable)
            {
                IsSidePanelOn = true;
            }
        }

        private void CreateNewWindow()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyNewWindow);
            AppEnvironment.Instance.CreateNewSdmMainWindow();
        }

        private void CreateNewTab()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyNewTab);
            AddDocument(DocumentViewModel.CreateDefaultDocument(this, false));
        }

        private void ToggleSidePanel()
        {
            IsSidePanelOn = !IsSidePanelOn;
        }

        private void ToggleFavoriteSection()
        {
            // Showing the section forces the side panel open; hiding it leaves the panel as is.
            ShouldShowFavoriteSection = !ShouldShowFavoriteSection;

            // Favorite Section should always make the Left Sidebar visible.
            if (ShouldShowFavoriteSection && !IsSidePanelOn)
            {
                IsSidePanelOn = true;
            }
        }

        private void ToggleQuickActionMenu()
        {
            IsActionMenuOn = !IsActionMenuOn;
        }

        private void LaunchHelp()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyHelp);
            // Help is started on a pool thread so the UI thread is not held up; failures there are
            // only logged.
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try
                {
                    Globals.StartOnlineAssistant("EXTERNAL_LINKING", "SDM");
                    UsageLogger.Log("Help", SdmUsageSource.UserSource);
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to launch help", e);
                }
            });
        }

        private void FocusOnUrlBar()
        {
            IsUrlBarFocused = true;
        }

        private void NavigateToNextTab()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyTabRight);
            // Wraps round: from the last tab moves to index 0. With no active document IndexOf
            // gives -1, so this picks the first tab.
            var currentIndex = Documents.IndexOf(ActiveDocument) + 1;
            if (currentIndex >= Documents.Count)
            {
                currentIndex = 0;
            }
            ActivateDocument(Documents[currentIndex]);
        }

        private void NavigateToPrevTab()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyTabLeft);
            // Wraps round to the last tab; with no active document -1 becomes -2 and is reset to
            // the last index as well.
            var currentIndex = Documents.IndexOf(ActiveDocument) - 1;
            if (currentIndex < 0)
            {
                currentIndex = Documents.Count - 1;
            }
            ActivateDocument(Documents[currentIndex]);
        }

        private void CloseCurrentWindow()
        {
            AppEnvironment.Instance.GetWindowFromViewModel(this).Close();
        }

        /// <summary>
        /// Select an item in the MRU list
        /// </summary>
        /// <remarks>
        ///     The <paramref name="o" /> argument gets populated when clicking on an item in the list. It is of type 
        ///     <see cref="IDocumentDefinition"/> as it is the type of the itemsource.
        /// </remarks>
        /// <param name="o">An item in the MRU list</param>
        private void SelectNavigationHistory(object o)
        {
            UsageLogger.Log(SdmUsageEvent.ClickBackNavigationSingle);
            // Parameters of any other type are ignored after usage is logged.
            if (o is not IDocumentDefinition navigationRecordViewModel)
            {
                return;
            }

            // Selecting the entry already shown is ignored so the page is not reloaded.
            if (ActiveDocument!=null && ActiveDocument.DocumentDefinition.Url.Equals(navigationRecordViewModel.Url))
            {
                return;
            }
            NavigateToUrl(navigationRecordViewModel.Url, false, true);
        }

        private void ToggleFocus()
        {
            UsageLogger.Log(SdmUsageEvent.HotkeyToggleFocus);
            if (ActiveDocument != null)
            {
                if (ActiveDocument.DoesDocumentViewerHasFocus())
                {
                    AppEnvironment.Instance.GetWindowFromViewModel(this).FocusOnLastControlHadFocus();
                }
                else
                {
                    ActiveDocument.FocusOnDocumentViewer();
                }
            }
            else
            {
                AppEnvironment.Instance.GetWindowFromViewModel(this).FocusOnLastControlHadFocus();
            }
        }

        private bool CanEnterTableMode()
        {
            return ActiveDocument != null && !ActiveDocument.IsInTableMode && ActiveDocument.SupportsLinking;
        }

        private bool CanEnterFreeSelectMode()
        {
            return ActiveDocument != null && !ActiveDocument.IsInFreeSelectMode && ActiveDocument.SupportsLinking;
        }

        private void ToggleExportSettings()
        {
            // The settings section is only opened on documents that support linking; toggling
            // always closes it when open.
            ActiveDocument.IsSettingsSectionOpen = !ActiveDocument.IsSettingsSectionOpen && ActiveDocument.SupportsLinking;
        }

        private bool CanNavigateForward()
        {
            return CanExecuteTabCommand() && NavigationStackManager.CanNavigateForward(ActiveDocument);
        }

        private void NavigateForward()
        {
            UsageLogger.Log(SdmUsageEvent.ClickNavigateForward);
            NavigationStackManager.NavigateForward(ActiveDocument);
        }

        private bool CanNavigateBack()
        {
            return CanExecuteTabCommand() && NavigationStackManager.CanNavigateBack(ActiveDocument);
        }

        private void NavigateBack()
        {
            UsageLogger.Log(SdmUsageEvent.ClickNavigateBack);
            NavigationStackManager.NavigateBack(ActiveDocument);
        }

        private void SetCurrentDocumentAsHomepage()
        {
            // The custom address applies only while the default homepage is switched off, so that
            // flag is cleared first.
            this.Settings.ShouldUseBelreVoDefaultSdmHomepage = false;
            this.Settings.CustomHomepageAddress = this.ActiveDocument.DocumentDefinition.Url;
        }
    }
}
