using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions;
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Outlook;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Text;
using System.Web;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Drawing = System.Drawing;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    using Controls;
    using Models;
    using Platform.Browser;
    using HttpUtilities = BelreVo.TaskPane.Lib.Outlook.HttpUtilities;
    using Platform.Presentation.Typeahead;
    using Properties;
    using System.Windows.Forms;
    /// <summary>
    /// View model for the standard control.
    /// </summary>
    internal class StandardControlViewModel : PanelForOutlookMainViewModel
    {
        #region fields

        /// <summary>
        /// Reference to the context manager, cached for performance
        /// </summary>
        private ContextManager _contextManager;

        /// <summary>
        /// Cache for the window type
        /// </summary>
        private OutlookHandleType _windowType;

        /// <summary>
        /// Cached value of the selected entity from the ticker list
        /// </summary>
        private Entity _selectedEntity;

        /// <summary>
        /// Cached value of the selected entity index
        /// </summary>
        private int _selectedIndex;

        /// <summary>
        /// Collection of entities currently found in the body of the email or calendar, excluding
        /// entities which could not be resolved.
        /// </summary>
        private readonly ObservableCollection<Entity> _entities;

        /// <summary>
        /// Prevents a recursive loop when setting the SelectedEntity value
        /// </summary>
        private bool _entitiesUpdateInProgress;

        /// <summary>
        /// Mapping of positions in the document to the matching entities. This is maintained in 
        /// addition to the _entities collection in order to retain position information as this
        /// information may be useful in future use cases
        /// </summary>
        private readonly IDictionary<int, Entity> _positionToEntity;

        /// <summary>
        /// Cached value of the max height for the ticker list "entity" expander
        /// </summary>
        private double _entitiesMaxHeight;

        /// <summary>
        /// Flag to indicate whether the report expander is expanded or not
        /// </summary>
        private bool _reportIsExpanded;

        /// <summary>
        /// Flag to indicate whether the matched ticker list expander is enabled or not
        /// </summary>
        private bool _matchedTickerListExpanderEnabled;

        /// <summary>
        /// Flag to indicate whether the matched ticker list is enabled or not
        /// </summary>
        private bool _matchedTickerListEnabled;

        /// <summary>
        /// Flag to indicate whether the manual parsing button is visible or not
        /// </summary>
        private bool _manualParsingButtonVisible;

        /// <summary>
        /// Flag to indicate whether manual parsing has been enabled or not (buttons / menu items)
        /// </summary>
        private bool _manualParsingButtonEnabled;

        /// <summary>
        /// Tooltip that can be shown to the user for why the button is shown but disabled in certain situations
        /// </summary>
        private string _manualParsingTooltip;

        /// <summary>
        /// Flag to indicate whether the add meeting button (for research data) has been enabled or not (buttons / menu items)
        /// </summary>
        private bool _addMeetingButtonEnabled;

        /// <summary>
        /// Flag to indicate whether the add meeting button (for research data) is visible or not - the button supercedes the parsing button.
        /// </summary>
        private bool _addMeetingButtonVisible;

        /// <summary>
        /// Tooltip that can be shown to the user for why the button is shown but disabled in certain situations
        /// </summary>
        private string _addMeetingTooltip;

        /// <summary>
        /// Flag to indicate whether the parse notice has been enabled or not
        /// </summary>
        private bool _parsingNoticeEnabled;

        /// <summary>
        /// Flag to indicate whether the anchor should be obtained from the report state
        /// when content item changes (new entity selected somehow)
        /// </summary>
        private bool _postProcessAnchor;

        /// <summary>
        /// Text to show for the parsing notice
        /// </summary>
        private string _parsingNotice;

        /// <summary>
        /// Text to show in the typeahead/entity list control's text box
        /// </summary>
        private string _typeaheadInput;

        /// <summary>
        /// Report class which maps to the report shown in the browser
        /// </summary>
        private string _reportClass;

        /// <summary>
        /// URL Anchor required when navigating / retrieving report.
        /// </summary>
        private string _urlAnchor;

        private string _lastReportID;

        /// <summary>
        /// Indicator used to flag whether the browser has been loaded once.  This ensures that pressing F5 won't attempt to reload a non-existent browser and throw an exception
        /// </summary>
        private bool _isBrowserLoaded;

        /// <summary>
        /// Mapping of report class keys to commands for firing the user event counter when fetching a report in that tab
        /// </summary>
        private readonly IDictionary<string, ICommand> _reportShowCommands;

        /// <summary>
        /// Panel configuration pushed to us via OUAPI
        /// </summary>
        private readonly OutlookStandardPanelInfo _standardPanelConfigInfo;

        /// <summary>
        /// The core component which tracks the entity and report selection of this panel
        /// </summary>
        private readonly ReportSelectionViewModel _reportSelectionViewModel;

        /// <summary>
        /// JavaScript extension for the report shown in the browser
        /// </summary>
        private readonly StandardJavaScriptExtension _reportJavaScriptExtension;

        // The below two delegates should be populated by the view of the standard control,
        // such that they provide helper functions from the UI
        /// <summary>
        /// Function to retrieve a snapshot of the entire browser window
        /// </summary>
        private FetchWindowContentsImageFunc _fetchReportControlContentsDelegate;
        /// <summary>
        /// Function to determine if the browser has loaded at least once
        /// </summary>
        private IsBrowserLoadedFunc _isBrowserLoadedDelegate;

        /// <summary>
        /// A magical number for maximum height of expanders
        /// </summary>
        private const double Over9000 = 9000.1;

        private const string TypeKey = "type";
        private const string ReportKey = "report";
        private const string IdKey = "id";
        private const string NameKey = "name";
        private const string CategoryKey = "category";

        /// <summary>
        /// FDS setting: The desired default report type
        /// </summary>
        private string DefaultReportClass { get; set; }

        /// <summary>
        /// The category of the current entity; "-" if there is no 'current' entity
        /// </summary>
        private string SelectedEntityCategory => _selectedEntity != null ? _selectedEntity.Category : "-";

        #endregion

        #region properties

        /// <summary>
        /// Setter for the function to fetch the report control contents
        /// </summary>
        public FetchWindowContentsImageFunc FetchReportControlContentsDelegate
        {
            set => _fetchReportControlContentsDelegate = value;
        }

        /// <summary>
        /// Setter for the function to determine whether the browser has loaded at least once
        /// </summary>
        public IsBrowserLoadedFunc IsBrowserLoadedDelegate
        {
            set => _isBrowserLoadedDelegate = value;
        }

        public override string SioHostDescription { get; set; }

        /// <summary>
        /// Reference to an object which satisfies the ISioClient interface
        /// </summary>
        public override ISioClient SioClient => _reportJavaScriptExtension;

        /// <summary>
        /// Configuration info for the standard panel
        /// </summary>
        public OutlookStandardPanelInfo ConfigInfo => _standardPanelConfigInfo;

        /// <summary>
        /// Reference to the report selection view model
        /// </summary>
        public ReportSelectionViewModel ReportSelectionViewModel => _reportSelectionViewModel;

        /// <summary>
        /// Current parsing mode - see description of <see cref="Lib.ParsingModeType"/> for details
        /// </summary>
        public ParsingModeType ParsingMode
        {
            get
            {
                var parsingState = ParsingModeType.Disabled;
                if (_contextManager != null
                && ((_contextManager.CurrentSelectedItemProperties & ContextItemProperties.CanBeAnalysed) == ContextItemProperties.CanBeAnalysed))
                {
                    var mode = ParsingModeSetting.Create(Container.AvailableFeatures);
                    if (mode != null)
                        parsingState = mode.ActualMode;
                }
                return parsingState;
            }
        }

        private bool IsParsingDisabled
        {
            get
            {
                bool isDisabled = true;
                var mode = ParsingModeSetting.Create(Container.AvailableFeatures);
                if (mode != null)
                    isDisabled = mode.IsParsingDisabled;
                return isDisabled;
            }
        }

        public override int OAPageID
        {
            get
            {
                int id = 17466; // Default

                try
                {
                    // If no mapping exists, 17466 is returned. A nested dictionary maps each
                    // URL-decoded anchor to its own ID. Any other value is used directly as the
                    // ID.
                    if (ReportState == null
                    || !ReportState.ContainsKey("OA_PAGE_ID"))
                        return id;

                    var idMapping = ReportState["OA_PAGE_ID"] as Dictionary<string, object>;
                    if (idMapping != null)
                    {
                        if (!string.IsNullOrWhiteSpace(_urlAnchor))
                        {
                            string decodedUrlAnchor = HttpUtility.UrlDecode(_urlAnchor);
                            if (idMapping.ContainsKey(decodedUrlAnchor))
                                id = Convert.ToInt32(idMapping[decodedUrlAnchor]);
                        }
                    }
                    else
                    {
                        id = Convert.ToInt32(ReportState["OA_PAGE_ID"]);
                    }
                }
                catch
                {
                    // better to eat the exception here than have styling throwing exceptions for XAML
                }

                return id;
            }
        }

        public double EntitiesMaxHeight
        {
            get
            {
                if (!_reportIsExpanded)
                    return Over9000;

                // While the report is collapsed, the list can grow without limit. A negative or
                // NaN height is clamped to 0.
                return !(_entitiesMaxHeight > 0.0)
                    ? 0.0
                    : _entitiesMaxHeight;
            }

            set
            {
                _entitiesMaxHeight = value;
                OnPropertyChanged(nameof(EntitiesMaxHeight));
            }
        }

        public string EntitiesTitle
        {
            get
            {
                if (_addMeetingButtonVisible)
                    return "";

                return $"{Resources.EntitiesTitle} ({_entities.Count})";
            }
        }

        public ObservableCollection<Entity> Entities => _entities;

        public bool MatchedTickerListExpanderEnabled
        {
            get => _matchedTickerListExpanderEnabled;
            set
            {
                _matchedTickerListExpanderEnabled = value;
                OnPropertyChanged(nameof(MatchedTickerListExpanderEnabled));
            }
        }

        public bool MatchedTickerListEnabled
        {
            get => _matchedTickerListEnabled;
            set
            {
                if (_matchedTickerListEnabled == value)
                    return;
                _matchedTickerListEnabled = value;
                OnPropertyChanged(nameof(MatchedTickerListEnabled));
            }
        }

        public bool ManualParsingButtonVisible
        {
            get => _manualParsingButtonVisible;
            set
            {
                if (_manualParsingButtonVisible == value)
                    return;
                _manualParsingButtonVisible = value;
                OnPropertyChanged(nameof(ManualParsingButtonVisible));
            }
        }

        public bool ManualParsingButtonEnabled
        {
            get => _manualParsingButtonEnabled;
            set
            {
                if (_manualParsingButtonEnabled == value)
                    return;
                _manualParsingButtonEnabled = value;
                OnPropertyChanged(nameof(ManualParsingButtonEnabled));
            }
        }

        public string ManualParsingTooltip
        {
            get => _manualParsingTooltip;
            set
            {
                if (_manualParsingTooltip == value)
                    return;
                _manualParsingTooltip = value;
                OnPropertyChanged(nameof(ManualParsingTooltip));
            }
        }

        public bool AddMeetingButtonEnabled
        {
            get => _addMeetingButtonEnabled;
            set
            {
                if (_addMeetingButtonEnabled == value)
                    return;
                _addMeetingButtonEnabled = value;
                OnPropertyChanged(nameof(AddMeetingButtonEnabled));
            }
        }

        public bool AddMeetingButtonVisible
        {
            get => _addMeetingButtonVisible;
            set
            {
                if (_addMeetingButtonVisible == value)
                    return;

                _addMeetingButtonVisible = value;
                OnPropertyChanged(nameof(AddMeetingButtonVisible));
                OnPropertyChanged(nameof(EntitiesTitle));
            }
        }

        public string AddMeetingTooltip
        {
            get => _addMeetingTooltip;
            set
            {
                if (_addMeetingTooltip == value)
                    return;
                _addMeetingTooltip = value;
                OnPropertyChanged(nameof(AddMeetingTooltip));
            }
        }

        public bool ParsingNoticeEnabled
        {
            get => _parsingNoticeEnabled;
            set
            {
                if (_parsingNoticeEnabled == value)
                    return;
                _parsingNoticeEnabled = value;
                OnPropertyChanged(nameof(ParsingNoticeEnabled));
            }
        }

        public string ParsingNotice
        {
            get => _parsingNotice;
            set
            {
                _parsingNotice = value;
                OnPropertyChanged(nameof(ParsingNotice));
            }
        }

        public string BrowserTitle
        {
            get
            {
                var mapping = ReportSelectionViewModel.Mapping;
                var title = mapping?.GetBrowserTitle(_reportClass);
                if (!string.IsNullOrEmpty(title))
                    return title;

                // Default behaviour
                return _selectedEntity?.Name ?? Resources.DefaultBrowserTitle;
            }
        }

        public bool BrowserVisible => !string.IsNullOrWhiteSpace(_reportClass) && ReportsSupported.IsSupported(_reportClass);

        public bool WidgetVisible
        {
            get
            {
                var mapping = ReportSelectionViewModel.Mapping;
                return mapping != null && mapping.GetIDWidgetVisible(_reportClass);
            }
        }

        public bool HasBrowserLoadedOnce
        {
            get
            {
                if (!_isBrowserLoaded)
                {
                    // Once the delegate reports a load, the result is cached and the delegate
                    // isn't called again. Until then it is called on every read, so it must be set
                    // before the first read.
                    _isBrowserLoaded = _isBrowserLoadedDelegate();
                }
                return _isBrowserLoaded;
            }
        }

        /// <summary>
        /// Header for the email control - differs if the current tool is being embedded in an email
        /// </summary>
        public string EmailCurrentContentsLabel
        {
            get
            {
                bool isInsertMode = false;
                if (_contextManager != null
                && _contextManager.SioContext.CurrentSelectedItemType == OutlookObjType.Editor
                && (_contextManager.CurrentSelectedItemProperties & ContextItemProperties.IsSubjectOfEditor) == ContextItemProperties.IsSubjectOfEditor)
                {
                    isInsertMode = true;
                }
                
                return !isInsertMode
                    ? Resources.EmailCurrentTab
                    : Resources.InsertCurrentTabIntoEmail;
            }
        }

        public string TypeaheadInput
        {
            get => _typeaheadInput;
            set
            {
                // Null and whitespace are stored as "", so a later null after "" still raises a
                // change.
                if (_typeaheadInput != null && value != null && string.CompareOrdinal(_typeaheadInput, value) == 0)
                    return;
                if (_typeaheadInput == null && value == null)
                    return;

                _typeaheadInput = string.IsNullOrWhiteSpace(value) ? "" : value;
                OnPropertyChanged(nameof(TypeaheadInput));
            }
        }

        public TypeaheadDataSetItem TypeaheadItem
        {
            set
            {
                if (value == null)
                    return;

                var converter = new TypeAheadToEntityConverter(_standardPanelConfigInfo);
                Entity entity = converter.GetEntity(value);
                if (entity == null)
                    return;

                var entityCount = _entities.Count;
                for (int i = 0; i < entityCount; ++ i)
                {
                    Entity e = _entities[i];
                    if (e == null)
                        continue;
                    // If the chosen item matches a listed entity by category and friendly key, the
                    // listed instance is selected, so that SyncSelectedEntityIndex can find it
                    // through Equals.
                    if (e.Category.Equals(entity.Category)
                    && e.UserFriendlyKey.Equals(entity.UserFriendlyKey))
                    {
                        entity = e;
                        break;
                    }
                }

                _reportSelectionViewModel.SelectedEntity = entity;
            }
        }

        public Entity SelectedEntity
        {
            get => _selectedEntity;
            set
            {
                // SyncEntitiesList sets this flag while it clears and refills _entities. Bindings
                // can push a null or stale selection during that rebuild, and those writes are
                // ignored here.
                if (_entitiesUpdateInProgress)
                {
                    return;
                }
                // The old script is captured before the selection changes so the browser is told
                // to refresh only when the new script differs from the old one.
                var oldReportRefreshScript = ReportRefreshScript;

                _selectedEntity = value;
                if (_selectedEntity != null && !_selectedEntity.IsUnresolved)
                {
                    TypeaheadInput = _selectedEntity.UserFriendlyKey;
                    bool needsSync = true;
                    if (_entities.Count == 0)
                    {
                        needsSync = false;
                    }
                    else if (_selectedIndex >= 0 && _selectedIndex < _entities.Count)
                    {
                        var entityAtIndex = _entities[_selectedIndex];
                        if (entityAtIndex != null && entityAtIndex.Equals(_selectedEntity))
                        {
                            needsSync = false;
                        }
                    }

                    if (needsSync)
                    {
                        SyncSelectedEntityIndex();
                    }
                }
                OnPropertyChanged("SelectedEntityIdentifier");
                OnPropertyChanged("SelectedEntityTypeAndID");
                OnPropertyChanged(nameof(BrowserTitle));
                OnPropertyChanged(nameof(ReportsSupported));

                // The report tab is re-chosen before the refresh script is built, because
                // UpdateReportRefreshScript reads ReportState, and ReportState depends on
                // _reportClass.
                ReportSwitchToDefault(true); // We manipulate the BrowserVisible flag

                UpdateReportRefreshScript();
                // Only refresh if the report refresh script has changed
                if (!string.IsNullOrWhiteSpace(ReportRefreshScript))
                {
                    if (string.IsNullOrWhiteSpace(oldReportRefreshScript) || 0 != string.CompareOrdinal(oldReportRefreshScript, ReportRefreshScript))
                    {
                        // Don't need to update javascript if no entity
                        if (_selectedEntity != null)
                            OnPropertyChanged(nameof(ReportRefreshScript));
                    }
                }

                // The link is stored on every selection, even when the entity is null or
                // unresolved, so the startup "last link" follows the most recent state.
                StoreCurrentSyvarel();
            }
        }

        /// <summary>
        /// Holder for the selected entity index
        /// </summary>
        public int SelectedIndex
        {
            get => _selectedIndex;
            set
            {
                _selectedIndex = value;

                // An index outside the list, such as -1 when cleared, is stored but doesn't change
                // the selection.
                if (_selectedIndex >= 0 && _selectedIndex < _entities.Count)
                    _reportSelectionViewModel.SelectedEntity = _entities[_selectedIndex];
            }
        }

        public string SelectedEntityIdentifier => _selectedEntity == null ? "" : _selectedEntity.Identity;

        public string SelectedEntityTypeAndID => _selectedEntity == null ? "" : _selectedEntity.TypeAndID();

        /// <summary>
        /// The current report's class, if not valid is null
        /// </summary>
        public string ReportClass
        {
            get => _reportClass;
            private set
            {
                var newReportClass = value;

                var stateName = GetReportStateName(SelectedEntityCategory, newReportClass);
                var rs = ReportsSupported;
                // && binds tighter than ||, so the class is cleared either when nothing is
                // supported for the current category and window, or when no report state exists
                // and the tab is not always selectable.
                if (rs == null || stateName == null && !rs.IsTabAlwaysSelectable(newReportClass))

                    newReportClass = null;

                var isReportClassChanged = false;
                var isReportStateChanged = false;
                
                // The first clause alone already detects every change, because string != compares
                // by value. The two later clauses only repeat cases it covers.
                if (newReportClass != _reportClass
                    || (newReportClass == null && _reportClass != null)
                    || (newReportClass != null && _reportClass != null && string.CompareOrdinal(newReportClass, _reportClass) != 0))
                {
                    isReportClassChanged = true;
                }
                // The report state changes independently of the class: two report classes can map
                // to the same SIDEBAR_HTML_REPORT_ID, and then no ReportState refresh is raised.
                // _lastReportID is reset by every read of ReportState, so this comparison reflects
                // the most recent read.
                if (_lastReportID != stateName
                    || (_lastReportID == null && stateName != null)
                    || (_lastReportID != null && stateName != null && string.CompareOrdinal(_lastReportID, stateName) != 0))
                {
                    isReportStateChanged = true;
                }

                if (isReportClassChanged)
                    _reportClass = newReportClass;

                if (isReportStateChanged)
                {
                    OnPropertyChanged(nameof(WidgetVisible));
                    OnPropertyChanged(nameof(BrowserTitle));
                    OnPropertyChanged(nameof(BrowserVisible));

                    // Before the browser has loaded, the ReportState notification is posted at
                    // Background priority rather than raised inline, so the sidebar repaints after
                    // the initial focus.
                    if (!HasBrowserLoadedOnce)
                    {
                        // Sidebar doesn't painting in certain osciliiations (after initial focus) unless we do this
                        // We don't care about the return value here, because this should only be executed once
                        DispatcherOperationCallback cb = o =>
                        {
                            OnPropertyChanged(nameof(ReportState));
                            return null;
                        };
                        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, cb, null);
                    }
                    else
                    {
                        OnPropertyChanged(nameof(ReportState));
                    }
                }

                if (isReportClassChanged)
                    OnPropertyChanged(nameof(ReportClass));
            }
        }

        /// <summary>
        /// Get and set whether the report's expander is expanded or not
        /// </summary>
        public bool ReportIsExpanded
        {
            get => _reportIsExpanded;
            set
            {
                if (_reportIsExpanded == value)
                    return;

                _reportIsExpanded = value;
                OnPropertyChanged(nameof(EntitiesMaxHeight));
            }
        }

        public ReportsSupportedFlags ReportsSupported
        {
            get
            {
                ReportsSupportedFlags rs = null;

                var mapping = ReportSelectionViewModel.Mapping;
                if (mapping != null)
                    rs = mapping.GetReportSupportFlags(new ReportSupportedKeys(SelectedEntityCategory, _windowType));

                return rs;
            }
        }

        /// <summary>
        /// State to pass to the SIO (or whatever is rendering the sidebar) regarding how the report state mapping
        /// is configured
        /// </summary>
        public Dictionary<string, object> ReportState
        {
            get
            {
                ReportState state = null;
                var mapping = ReportSelectionViewModel.Mapping;
                if (mapping != null && !string.IsNullOrWhiteSpace(_reportClass))
                    state = mapping.GetState(new ReportSupportedKeys(SelectedEntityCategory, _windowType), _reportClass);

                _lastReportID = null;

                if (state != null && state.ContainsKey("SIDEBAR_HTML_REPORT_ID"))
                    _lastReportID = state["SIDEBAR_HTML_REPORT_ID"].ToString();

                return state as Dictionary<string, object>;
            }
        }
        /// <summary>
        /// Reference to the Javascript Extension class representing the report.
        /// </summary>
        public HtmlReportJavaScriptExtension ReportJavaScriptExtension => _reportJavaScriptExtension;

        /// <summary>
        /// Safe JavaScript arguments, formatted as a single string, which are prefixed and suffixed onto an
        /// an entity identifier to refresh a report; useful for properties which are bound to in XAML
        /// and need to be rebound separately to the browser time
        /// </summary>
        public string ReportRefreshScript { get; set; }

        /// <summary>
        /// An action to be invoked in javascript when the webbrowser navigates to an external page that isn't Belrevo
        /// </summary>
        public BrowserWindow.AddressChangedHandler OnReportUrlChanged
        {
            get
            {
                return (address) =>
                {
                    // Navigation to the sidebar HTML report host page itself is ignored. The
                    // anchor and the stored link are left as they were.
                    if (string.CompareOrdinal(address, "https://belrevo.com/excel/sidebar/htmlreport") == 0)
                        return;

                    // We need to post-process anchor details for MAIN KEY: 28 and MAIN KEY: 36, which route to URL anchors instead of UI elements
                    if (_postProcessAnchor)
                    {
                        // Only Main reports on equity entities and Calendar reports take their
                        // anchor from the selection model and push it to the page through a
                        // location.href script. In every other case the anchor comes from the
                        // fragment of the new address. With no entity selected, the category
                        // reads as "-", so the Main case does not match.
                        if ((string.CompareOrdinal(_reportClass, "Main") == 0
                            && string.CompareOrdinal(SelectedEntityCategory, "equity") == 0)
                        || string.CompareOrdinal(_reportClass, "Calendar") == 0)
                        {
                            _urlAnchor = _reportSelectionViewModel.UrlAnchor;

                            if (_urlAnchor != null)
                            {
                                ReportRefreshScript = "location.href = \"#" + HttpUtility.JavaScriptStringEncode(_urlAnchor) + "\";";
                                OnPropertyChanged("ReportRefreshScript");
                            }
                            // The flag is cleared only after the anchor has been applied once.
                            // Later navigations fall through to reading the fragment from the
                            // address.
                            _postProcessAnchor = false;
                        }
                        else
                        {
                            // Only the text between the first and second '#' is kept. For example,
                            // "a#b#c" gives "b".
                            _urlAnchor = address.IndexOf('#') != -1
                                                ? address.Split('#')[1]
                                                : null;
                        }
                    }
                    else
                    {
                        _urlAnchor = address.IndexOf('#') != -1
                                            ? address.Split('#')[1]
                                            : null;
                    }

                    // Store whatever has occured (true syvarel)
                    StoreCurrentSyvarel();
                };
            }
        }
        #endregion

        #region constructor
        /// <summary>
        /// Public constructor
        /// </summary>
        /// <param name="container">The container view model</param>
        internal StandardControlViewModel(OutlookMainViewModel container)
            : base(container)
        {
            _standardPanelConfigInfo = container.StandardPanelConfigInfo;
            _selectedEntity = null;
            _selectedIndex = 0;
            _entities = new ObservableCollection<Entity>();
            _entitiesMaxHeight = 0.0;
            _entitiesUpdateInProgress = false;
            _positionToEntity = new SortedDictionary<int, Entity>();
            _reportJavaScriptExtension = new StandardJavaScriptExtension(this);
            _reportClass = "";
            _postProcessAnchor = true;

            _reportIsExpanded = true;
            _reportShowCommands = new Dictionary<string, ICommand>();

            var stateMapping = new ReportStateMapping(Container.AvailableReportStates, _standardPanelConfigInfo.EntityInfoList, _standardPanelConfigInfo.ReportClasses);
            _reportSelectionViewModel = new ReportSelectionViewModel(stateMapping);
            _reportSelectionViewModel.UpdateHandler += ReportSelection_Updated;

            _manualParsingCommand = new RelayCommand(param => ManualParsing());
            _addMeetingCommand = new RelayCommand(param => AddMeeting());
            _shareCopyToClipboardCommand = new RelayCommand(param => ShareCopyToClipboard());
            _emailCurrentContentsCommand = new RelayCommand(param => EmailCurrentContents());

            // Register listeners for content change events
            _contextManager = ContextManager.GetInstance();
            _windowType = _contextManager.WindowRef.Type;
            _contextManager.ContentItemChangedHandler += ContextManager_ContentItemChanged;
            _contextManager.SelectionPropsChangedHandler += ContextManager_SelectionPropsChangedHandler;
            _contextManager.ParsingStateChangeHandler += ContextManager_ParsingStateChanged;
            _contextManager.SnapshotChangedHandler += ContextManager_SnapshotChangedHandler;
            _contextManager.WindowTypeChangedHandler += ContextManager_WindowChangedHandler;
            ResetEntitiesExpander();
        }

        /// <summary>
        /// Core logic for handling SYVAREL links and report supported logic
        /// </summary>
        protected override void Init()
        {
            try
            {
                SidebarUtilities.InvokeOnDispatcher(() =>
                {
                    // This runs at ApplicationIdle on the dispatcher, so Inited is checked inside
                    // the callback, where it reflects all earlier queued calls.
                    if (Inited)
                        return;

                    // This check needs to be done here because the Chronos window isn't loaded before Outlook Main
                    EnsureChronosSettings();
                    SidebarOutlookContextSnapshot snapshot = _contextManager.SioContext.LatestContextSnapshot;

                    // A ProcessLink action in the latest snapshot takes precedence over the
                    // startup setting.
                    if (snapshot != null
                    && snapshot.ActionId == "ProcessLink")
                    {
                        // If we get ProcessLink, this overrides any other behaviour - process it first
                        SelectEntityAndReport(snapshot.ActionParameters);
                    }
                    else
                    {
                        string syvarel = null;
                        switch (OutlookSidebarSettings.OnStartup.Value)
                        {
                            case OnStartupType.LastSYVARELLink:
                                syvarel = OutlookSidebarSettings.LastSyvarelLink.Value;
                                break;
                            case OnStartupType.CustomSYVAREL:
                                syvarel = OutlookSidebarSettings.CustomSyvarelLink.Value;
                                break;
                            // When nothing is configured for startup, the default tab is chosen
                            // from the always-selectable ones only, and the anchor is not
                            // post-processed.
                            case OnStartupType.None: // No Startup (use default behaviour)
                                _postProcessAnchor = false;
                                ReportSwitchToDefault(true);
                                Inited = true;
                                return;
                            default:
                                break;
                        }

                        // If the startup value is not one of the handled cases, syvarel stays null,
                        // and the parse result then clears the selection.
                        SelectEntityAndReport(HttpUtilities.ParseQueryString(syvarel));
                    }

                    // This must happen whatever happens first - otherwise there is an un-handled case where the report switch is calulated before
                    // the book is switched (crash / hang)
                    ReportSwitchToDefault(false);
                    Inited = true;
                }, DispatcherPriority.ApplicationIdle);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        
        private void SelectEntityAndReport(NameValueCollection parameters)
        {
            // SYVAREL logic -> Could be processlink or use what is stored in settings
            if (parameters?.HasKeys() != true)
            {
                // There is no entity - probably some junk email where this link type doesn't fit
                _reportSelectionViewModel.SelectedEntityAndReportType = null;
                return;
            }

            // Convert the a processlink syvarel into an entity (from ticker list == tickers and people), and apply it.
            // ProcessLink -> ID -> NAME
            _reportSelectionViewModel.SelectedEntityAndReportType = Tuple.Create(
                        new Entity(parameters[IdKey],
                                parameters[NameKey] != null ? Uri.UnescapeDataString(parameters[NameKey]) : null,
                                    parameters[CategoryKey] ?? "-"),
                        parameters[ReportKey] ?? parameters[TypeKey],
                            parameters[HttpUtilities.AnchorKey]);
        }

        private void EnsureChronosSettings()
        {
            OutlookChronosSettings chronosData =  Container.StandardPanelConfigInfo.ChronosSettings;
            // The values pushed with the panel only seed settings the user has never stored.
            // Anything already stored wins.
            if (((PersistSettingBase<int>)OutlookSidebarSettings.ReminderInMinutes).ExistInStore == false
            && chronosData.Reminder != null)
                OutlookSidebarSettings.ReminderInMinutes.Value = chronosData.Reminder.Value;

            // We never reach "Free" as the default except in panels we push to - it doesn't make sense, and the last thing a user wants is to be deemed 'busy' during a meeting.
            if (((PersistSettingBase<OutlookAppointmentBusyStatus>) OutlookSidebarSettings.BusyStatus).ExistInStore == false
            && Enum.TryParse(chronosData.BusyStatus, out OutlookAppointmentBusyStatus mappedOutlookAppointmentBusyStatus)
            && Enum.IsDefined(typeof(OutlookAppointmentBusyStatus), mappedOutlookAppointmentBusyStatus))
                OutlookSidebarSettings.BusyStatus.Value = mappedOutlookAppointmentBusyStatus;
        }

        /// <summary>
        /// Syncs the selected entity index from entity list and the currently selected entity
        /// </summary>
        private void SyncSelectedEntityIndex()
        {
            var entityCount = _entities.Count;
            int selectedIndex;
            // This finds the first position whose entity equals the selection. If none is found,
            // the old index is kept rather than reset.
            for (selectedIndex = 0; selectedIndex != entityCount; ++selectedIndex)
            {
                var entity = _entities[selectedIndex];
                if (entity != null && entity.Equals(_selectedEntity))
                    break;
            }
            if (selectedIndex == entityCount)
                return;

            // No notification is raised when the index is unchanged, so bindings are not
            // retriggered in a loop.
            if (_selectedIndex == selectedIndex)
                return;

            _selectedIndex = selectedIndex;
            OnPropertyChanged(nameof(SelectedIndex));
        }

        /// <summary>
        /// Helper method to set or remove the entity at some position in the document. Does not sync
        /// the entire set of entities, just this position's entry only; handling null values or
        /// unresolved entries without exceptions.
        /// </summary>
        private void SetEntityAtPosition(Entity entity, int pos)
        {
            var currentEntityCount = _entities.Count;

            // Clear old entity from this position
            if (_positionToEntity.ContainsKey(pos))
            {
                var oldEntity = _positionToEntity[pos];
                // If the position already holds an equal entity, nothing is changed and no list or
                // selection resync happens.
                if (entity != null && oldEntity.Equals(entity))
                {
                    return; // No changes
                }
                _positionToEntity.Remove(pos);
            }

            // Only add if it's not null
            if (entity != null 
                && !entity.IsUnresolved)
            {
                _positionToEntity.Add(pos, entity);
            }

            // Sync the entities collection with the new state
            SyncEntitiesList();

            // Update the title (if out of sync)
            int newEntityCount = _entities.Count;
            if (currentEntityCount != newEntityCount)
                OnPropertyChanged(nameof(EntitiesTitle));
            
            // We need to sync the ticker list - certain situations mean we want to show / hide it based on count
            if (currentEntityCount == 0 && newEntityCount > 0)
            {
                // Show the ticker list if we weren't showing it before
                if (!_matchedTickerListEnabled)
                {
                    MatchedTickerListEnabled = true;
                    ParsingNoticeEnabled = false;

                }
                if (SelectedEntity == null)
                {
                    // Choose the first by default, so a valid entity is always shown
                    _reportSelectionViewModel.SelectedEntity = _entities[0];
                }
            }
            else if (currentEntityCount > 0 && newEntityCount == 0)
            {
                if (_matchedTickerListEnabled)
                {
                    // Hide the ticker list if we were hiding it before (there are no entities)
                    MatchedTickerListEnabled = false;
                    ParsingNoticeEnabled = true;
                }
            }
            else
            {
                // The currently selected entity might have disappeared from list
                SyncSelectedEntityIndex();
            }
        }

        private void DoSyncEntitiesExplorer(ParsingModeType parsingMode)
        {
            ContextItemProperties current = _contextManager.CurrentSelectedItemProperties;

            var flags = ContextItemProperties.CanBeAnalysed;
            if ( (current & flags) == flags)
            {
                // If parsing is off by subscription, the button is shown but disabled, with the
                // subscription tooltip, so the user can see why it can't be used.
                if (IsParsingDisabled)
                {
                    ManualParsingButtonVisible = true;
                    ManualParsingButtonEnabled = false;
                    ManualParsingTooltip = Resources.ManualParsingSusbscriptionRequired;
                    MatchedTickerListExpanderEnabled = true;
                }
                else
                {
                    // Manual parsing button is visible if: no entities yet, and not automatic-parsing mode (so parsing is disabled)
                    ManualParsingButtonVisible = !_parsingNoticeEnabled && !_matchedTickerListEnabled && parsingMode == ParsingModeType.Manual;
                    ManualParsingButtonEnabled = (parsingMode == ParsingModeType.Manual);
                    MatchedTickerListExpanderEnabled = (parsingMode != ParsingModeType.Disabled);
                }
                AddMeetingButtonEnabled = false;
                AddMeetingButtonVisible = false;
                return;
            }

            // Items that can't be analysed may still be meeting targets. In that case the
            // add-meeting controls replace the parsing button.
            ManualParsingButtonEnabled = false;
            ManualParsingButtonVisible = false;

            var researchDataValidItemTarget = false;
            var canChangeSelectionUploadResearchData = false;

            flags = ContextItemProperties.ValidResearchDataTarget;
            if ( (current & flags) == flags)
            {
                researchDataValidItemTarget = true;
            }
            flags = ContextItemProperties.CanAddResearchData;
            if ( (current & flags) == flags)
            {
                canChangeSelectionUploadResearchData = true;
            }

            MatchedTickerListExpanderEnabled = researchDataValidItemTarget;
            AddMeetingButtonVisible = researchDataValidItemTarget;
            AddMeetingButtonEnabled = canChangeSelectionUploadResearchData;

            // Clarify tooltip for uploading
            if (researchDataValidItemTarget && !canChangeSelectionUploadResearchData)
            {
                string tooltip = Resources.UploadMeetingUnauthorised;

                // This isn't a outlook calendar event we can add to, or create.
                flags = ContextItemProperties.IsUnsupported;
                if ( (current & flags) == flags)
                {
                    tooltip = Resources.ThirdPartyMeetingUnsupported;
                }
                else
                {
                    // Both flags are masked, and the result must equal WasCreatedThere alone,
                    // meaning it was created there but is not on a writable calendar. When the
                    // item both was created there and is writable, the generic unauthorised
                    // tooltip is kept.
                    flags = ContextItemProperties.WasCreatedThere | ContextItemProperties.OnWritableCalendar;
                    if ((current & flags) == ContextItemProperties.WasCreatedThere)
                    {
                        tooltip = Resources.OutlookPermissionsRequired;
                    }
                }
                AddMeetingTooltip = tooltip;
            }
        }

        private void ResetEntitiesExpander()
        {
            ParsingModeType parsingMode = ParsingMode;
            // Only Transparent mode starts with the "initialising" notice. In the other modes the
            // notice stays hidden until a parsing state arrives.
            if (parsingMode == ParsingModeType.Transparent)
            {
                ParsingNotice = Resources.ProcAnalysisInitialising;
                ParsingNoticeEnabled = true;
            }
            else
            {
                ParsingNoticeEnabled = false;
            }
            MatchedTickerListEnabled = false;
            DoSyncEntitiesExplorer(parsingMode);
        }

        /// <summary>
        /// Syncs the state of the entities explorer, e.g. ensure that the [(MARK-REL) Manual Parsing] button
        /// is hidden when it shouldn't be, that the pane is greyed whenever parsing is reset to initial state, etc.
        /// </summary>
        private void SyncEntitiesExpander()
        {
            DoSyncEntitiesExplorer(ParsingMode);
        }

        /// <summary>
        /// Synchronises the entity list by adding on changes, ignoring duplicates and preserving
        /// a constistent order; follows the ascending order of the numerical key of the mapping
        /// of position to entity
        /// </summary>
        private void SyncEntitiesList()
        {
            ICollection<int> positions = _positionToEntity.Keys;

            // Block the _reportSelectionViewModel.SelectedEntity name from being updated as data-binding is processed
            _entitiesUpdateInProgress = true;

            // Simple case, zero entities
            if (positions.Count == 0)
            {
                _entities.Clear();
                _entitiesUpdateInProgress = false;
                return;
            }
            
            // First build a new list as it probably won't be created in 
            // the right order as the mapping
            ISet<string> existingCheck = new HashSet<string>();
            // The positions are read in ascending order, because the map is a SortedDictionary. An
            // entity that appears at several positions is listed once, at its earliest position,
            // keyed by Identity.
            IList<Entity> entityList = new List<Entity>();
            foreach (var pos in positions)
            {
                var entity = _positionToEntity[pos];
                // No duplicates when showing entities
                if (!existingCheck.Contains(entity.Identity))
                {
                    entityList.Add(entity);
                    existingCheck.Add(entity.Identity);
                }
            }

            // The collection is cleared and refilled while the update flag is set, so the interim
            // empty state does not reach SelectedEntity.
            _entities.Clear();

            foreach (var entity in entityList)
                _entities.Add(entity);

            _entitiesUpdateInProgress = false;
        }
        
        /// <summary>
        /// Gets the state name for the report, if it exists
        /// </summary>
        /// <param name="category">The category of the desired entity (e.g. equity, market)</param>
        /// <param name="reportClass">The class of report to use</param>
        /// <returns>The value of the state name found</returns>
        private string GetReportStateName(string category, string reportClass)
        {
            var mapping = ReportSelectionViewModel.Mapping;

            if (mapping == null)
                return null;

            var state = mapping.GetState(new ReportSupportedKeys(category, _windowType), reportClass);

            if (state != null && state.ContainsKey("SIDEBAR_HTML_REPORT_ID"))
                return state["SIDEBAR_HTML_REPORT_ID"].ToString();

            return null;
        }

        /// <summary>
        /// Switch to the most appropriate report tab currently associated with the ticker list explorer
        /// </summary>
        /// <param name="chooseFirstReportAlwaysSelectable">
        /// If true, only choose the first report tab which is "always selectable", e.g. the Item tab;
        /// otherwise choose the first tab which has a report state or is always selectable
        /// </param>
        private void ReportSwitchToDefault(bool chooseFirstReportAlwaysSelectable)
        {
            var defaultReportClass = DefaultReportClass;

            var reportsSupported = ReportsSupported;
            if (reportsSupported != null)
            {
                // The user's default tab isn't supported?
                if (!reportsSupported.IsSupported(defaultReportClass) && !reportsSupported.IsTabAlwaysSelectable(defaultReportClass))
                {
                    // Try to find the first supported report until we find one
                    defaultReportClass = null;

                    foreach (var report in ReportSelectionViewModel.Mapping.ReportClassNames)
                    {
                        // With true, only always-selectable tabs qualify. With false, any tab that
                        // has a report state for the current category also qualifies.
                        // ReportClassNames is walked in order, and the first match wins.
                        if ((!chooseFirstReportAlwaysSelectable && !string.IsNullOrEmpty(GetReportStateName(SelectedEntityCategory, report))) || reportsSupported.IsTabAlwaysSelectable(report)) // Report is supported => get first
                        {
                            defaultReportClass = report;
                            break;
                        }
                    }
                }
            }
            else
            {
                // Nothing supported for those reports
                defaultReportClass = null;
            }
            
            // The setter may turn the requested class into null, so BrowserVisible is raised
            // afterwards whatever the outcome.
            TrySwitchReportClass(defaultReportClass);
            OnPropertyChanged("BrowserVisible");
        }

        private void UpdateReportRefreshScript()
        {
            string reportRefreshScript = "";
            string identifier = SelectedEntityIdentifier;
            if (!string.IsNullOrWhiteSpace(identifier))
            {
                // The prefix and suffix can be missing from a state. Then the script stays empty
                // and no refresh is pushed.
                var state = ReportState;
                // Security: We need to check for the existence of the parameters as they're not included in some states (e.g. if the entire page refreshes and scrolls 
                // to the top vs. only partial updating of content)
                if (state != null
                    && state.TryGetValue("SIDEBAR_REFRESH_PREFIX", out var prefixValue)
                    && state.TryGetValue("SIDEBAR_REFRESH_SUFFIX", out var suffixValue))
                {
                    string prefix = (string)prefixValue;
                    string suffix = (string)suffixValue;
                    reportRefreshScript = prefix + identifier + suffix;
                }
            }
            ReportRefreshScript = reportRefreshScript;
        }

        private void StoreCurrentSyvarel()
        {
            if (_reportClass == null)
                return;

            var link = new StringBuilder("syvarel://Outlook/Sidebar/ShowReport?");
            link.Append($"report={ _reportClass}");
            if (_selectedEntity != null)
            {
                if (_selectedEntity.Identity != null)
                {
                    link.Append($"&id={ _selectedEntity.Identity}");
                }
                if (_selectedEntity.Name != null)
                {
                    link.Append($"&name={ Uri.EscapeDataString(_selectedEntity.Name)}");
                }
                // "-" is the placeholder for "no category", and it is left out so that parsing
                // falls back to "-" again.
                if (_selectedEntity.Category != null && _selectedEntity.Category != "-")
                {
                    link.Append($"&category={ _selectedEntity.Category}");
                }
            }
            if (_urlAnchor != null)
            {
                link.Append($"#{ _urlAnchor}");
            }
            OutlookSidebarSettings.LastSyvarelLink.Value = link.ToString();
        }
        #endregion

        #region commands
        private readonly ICommand _manualParsingCommand;
        /// <summary>
        /// Returns the command to force parsing logic if in the correct mode
        /// </summary>
        public ICommand ManualParsingCommand { get { return _manualParsingCommand; } }
        private void ManualParsing()
        {
            try
            {
                // Show the initialising notice until ContextManager_ParsingStateChanged is fired
                ManualParsingButtonVisible = false;
                MatchedTickerListEnabled = false;
                ParsingNotice = Resources.ProcAnalysisInitialising;
                ParsingNoticeEnabled = true;
                // Start whatever the user wants to do
                _contextManager.ParseCurrentContent();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private readonly ICommand _addMeetingCommand;
        /// <summary>
        /// Returns the command to force adding the current research data if in the correct mode
        /// </summary>
        public ICommand AddMeetingCommand => _addMeetingCommand;

        private void DoAddMeeting()
        {
            try
            {
                _contextManager.AddResearchDataToCurrentSelection();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void AddMeeting()
        {
            try
            {
                // Adding research data is deferred to ApplicationIdle on the dispatcher, so it
                // runs after any pending UI work.
                SidebarUtilities.InvokeOnDispatcher(DoAddMeeting, DispatcherPriority.ApplicationIdle);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private readonly ICommand _shareCopyToClipboardCommand;
        /// <summary>
        /// Returns the command to take a screenshot of the current tool being sharebed
        /// </summary>
        public ICommand ShareCopyToClipboardCommand { get { return _shareCopyToClipboardCommand; } }
        private void ShareCopyToClipboard()
        {
            try
            {
                if (_fetchReportControlContentsDelegate == null)
                    return; // Nothing to copy to clipboard

                Drawing.Image clipboardImage = _fetchReportControlContentsDelegate();
                if (clipboardImage == null)
                    return; // Nothing to copy to clipboard

                Clipboard.SetImage(clipboardImage);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private readonly ICommand _emailCurrentContentsCommand;

        /// <summary>
        /// Returns the command to embed an the current tool being sharebed into an email
        /// </summary>
        public ICommand EmailCurrentContentsCommand => _emailCurrentContentsCommand;

        private void EmailCurrentContents()
        {
            try
            {
                if (_fetchReportControlContentsDelegate == null)
                    return; // Nothing to copy to clipboard

                Drawing.Image clipboardImage = _fetchReportControlContentsDelegate();
                if (clipboardImage == null)
                    return; // Nothing to copy to clipboard

                IntPtr emailMessageHandle = IntPtr.Zero;
                if (_contextManager != null)
                {
                    var ctx = _contextManager.SioContext;
                    // The image is embedded into the open editor only when the editor belongs to
                    // an Outlook window. Otherwise a zero handle is passed.
                    if (ctx.CurrentSelectedItemType == OutlookObjType.Editor)
                    {
                        var curWnd = ctx.CurrentWindow;
                        if (curWnd.Type == OutlookHandleType.Outlook)
                        {
                            emailMessageHandle = curWnd.Handle;
                        }
                    }
                }
                Globals.OutlookApplication?.EmbedImageWithinEmail(clipboardImage, emailMessageHandle);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Returns the command to enable a particular report
        /// </summary>
        /// <param name="reportClassName">
        /// The name of the report
        /// </param>
        /// <returns>The command to execute</returns>
        public ICommand FetchReportEnableCommand(string reportClassName)
        {
            if (string.IsNullOrEmpty(reportClassName))
                return null;

            if (_reportShowCommands.ContainsKey(reportClassName))
                return _reportShowCommands[reportClassName];

            // Do not create a new command for non-existent reports
            var mapping = ReportSelectionViewModel.Mapping;
            // Unknown report classes get no command and aren't cached, so a later mapping that
            // includes them can still create one.
            if (mapping == null || (mapping.GetReportClass(reportClassName) == null))
                return null;

            ICommand command = new RelayCommand(o =>
            {
                try
                {
                    if (_contextManager == null)
                        return;

                    // The command reuses the current entity and anchor and changes only the report
                    // class. It is built once per class name and cached.
                    _reportSelectionViewModel.SelectedEntityAndReportType = Tuple.Create(_selectedEntity, reportClassName, _urlAnchor);
                }
                catch (Exception e)
                {
                    TPLogger.Error(e);
                }
            });
            _reportShowCommands.Add(reportClassName, command);
            return command;
        }

        #endregion

        #region helper functions

        /// <summary>
        /// Called when Report Selection has been updated to sync the entity properties of the StandardControlViewModel
        /// </summary>
        /// <param name="sender">Should be a ReportSelectionViewModel</param>
        /// <param name="args">Empty arguments</param>
        private void ReportSelection_Updated(object sender, EventArgs args)
        {
            if (!(sender is ReportSelectionViewModel vm) || vm != _reportSelectionViewModel)
                return;

            // Whichever report the selection model switched to becomes the preferred class for
            // later entity changes.
            if (DefaultReportClass != vm.ReportClassName)
            {
                DefaultReportClass = vm.ReportClassName;
            }
            SelectedEntity = vm.SelectedEntity;
        }

        private void TrySwitchReportClass(string reportClass)
        {
            ReportClass = reportClass;

            // DefaultReportClass is updated only when the setter accepted the class unchanged and
            // an entity is selected. A rejected class never becomes the new default.
            if (string.CompareOrdinal(_reportClass, reportClass) == 0)
            {
                if (_selectedEntity != null)
                    DefaultReportClass = reportClass;
            }
        }
        #endregion

        #region event handlers
        /// <summary>
        /// Handler for when an entity is updated
        /// </summary>
        /// <param name="sender">The object that originated the notification</param>
        /// <param name="args">The arguments for this event</param>
        private void ContentItem_TextRangeUpdate(object sender, TextRangeUpdateEventArgs args)
        {
            var mapping = sender as EntityTextRangeMap;
            if (mapping == null)
                return;

            // Positions are keyed by the range index, the same key that
            // ContextManager_ContentItemChanged uses.
            var entity = mapping.Entities[args.Range.Index];

            // This has been checked by the context manager but check again in case of spec breaches in other callers (E.g. forcing parsing when not '.CanBeAnalysed')
            if (entity == null)
                return;

            // A copy is stored, so later changes to the mapping's entity object don't alter the
            // listed entity.
            SetEntityAtPosition(new Entity(entity), args.Range.Index);
        }

        /// <summary>
        /// Handles changes in content to the context manager
        /// </summary>
        /// 
        /// <param name="sender">The object that originated the notification</param>
        /// <param name="args">The arguments for this event</param>
        private void ContextManager_ContentItemChanged(object sender, ContentItemChangedEventArgs args)
        {
            var regenerateDetectedEntities = false;

            // Set position to enttiy mapping
            if (args.OldContentItem != null)
            {
                // The handler is moved from the old item's range map to the new one, so updates
                // from a previous item can't write into the current position map.
                args.OldContentItem.EntityToTextRangeMapping.TextRangeUpdateHandler -= ContentItem_TextRangeUpdate;
            }
            if (args.NewContentItem != null)
            {
                args.NewContentItem.EntityToTextRangeMapping.TextRangeUpdateHandler += ContentItem_TextRangeUpdate;
            }

            // Any switch away from an existing item wipes the positions, even when the new item's
            // positions would match.
            if (args.OldContentItem != null)
            {
                // Always wipe all entities when the item type changes
                _positionToEntity.Clear();
                regenerateDetectedEntities = true;
            }
            if (args.NewContentItem != null)
            {
                EntityTextRangeMap entityToTextRange = args.NewContentItem.EntityToTextRangeMapping;
                var entityCount = entityToTextRange.Entities.Count;
                if (0 != entityCount)
                {
                    // Avoid changing all entries if it's the same!
                    // This is desirable because it avoids resetting the ticker selection inadvertently
                    // to the top of the list which isn't expected behaviour
                    foreach (int pos in entityToTextRange.Entities.Keys)
                    {
                        var newEntity = entityToTextRange.Entities[pos];

                        if (_positionToEntity.ContainsKey(pos))
                        {
                            var oldEntity = _positionToEntity[pos];
                            // Entities reported as null or unresolved are dropped from the
                            // position map, so an empty position and an unresolved one look the
                            // same afterwards.
                            if (newEntity != null && oldEntity.Equals(newEntity))
                            {
                                // Returning here ends the whole handler, so later positions are
                                // not merged and the entity list, selected index, title and
                                // expander are not resynced. The ticker selection is kept whenever
                                // the first already-mapped position still holds an equal entity.
                                return; // No changes
                            }
                            _positionToEntity.Remove(pos);
                        }

                        // Only add if it's not null
                        if (newEntity != null 
                        && !newEntity.IsUnresolved)
                        {
                            _positionToEntity.Add(pos, newEntity);
                        }
                    }
                    regenerateDetectedEntities = true;
                }
            }
            if (!regenerateDetectedEntities)
                return;
            
            // The list has to be rebuilt before the index sync, because the index refers to
            // positions in the new list.
            SyncEntitiesList();
            // We have to sync the selected entity after we sync the entity list,
            // since the collection doesn't know that the view is still pointing to the old
            // selected entity (that can be removed / replaced)
            SyncSelectedEntityIndex();

            // Update the title
            OnPropertyChanged(nameof(EntitiesTitle));

            // Reset defaults
            ResetEntitiesExpander();
        }

        /// <summary>
        /// Handles changes in the parsing state for the current content that has changed
        /// </summary>
        /// <param name="source">The object that originated the notification</param>
        /// <param name="args">The arguments for this event</param>
        private void ContextManager_ParsingStateChanged(object source, ContextManager.ParsingStateChangeEventArgs args)
        {
            string notice = null;
            switch (args.NewParsingState)
            {
                case ContextManager.ParsingState.Checking:
                    notice = Resources.ProcAnalysisCheckingShort;
                    break;
                case ContextManager.ParsingState.Processing:
                    notice = Resources.ProcAnalysisOngoingShort;
                    break;
                case ContextManager.ParsingState.Errored:
                    notice = Resources.ProcAnalysisErrored;
                    break;
                case ContextManager.ParsingState.Complete:
                    notice = Resources.AnalysisNoEntitiesFound;
                    break;
                default:
                    break;
            }
            
            ParsingNotice = notice;
            // The notice is shown while checking even if entities are already listed. In the other
            // states it is shown only when the list is empty. Complete with no entities shows the
            // "none found" text.
            ParsingNoticeEnabled = !string.IsNullOrEmpty(notice) && (_entities.Count == 0 || args.NewParsingState == ContextManager.ParsingState.Checking);
            // This reads the field that was just updated, so the ticker list and the notice are
            // never both enabled.
            MatchedTickerListEnabled = !_parsingNoticeEnabled && _entities.Count > 0;
            SyncEntitiesExpander();
        }

        private void ContextManager_SelectionPropsChangedHandler(object sender, EventArgs e)
        {
            OnPropertyChanged("EmailCurrentContentsLabel");

            SyncEntitiesExpander();
        }

        private void ContextManager_SnapshotChangedHandler(object sender, EventArgs e)
        {
            if (_contextManager == null
                || _contextManager.SioContext == null)
                return;

            // Will cause the anchor to be read from the report state in OnReportUrlChanged
            _postProcessAnchor = true;

            SidebarOutlookContextSnapshot snapshot = _contextManager.SioContext.LatestContextSnapshot;
            if (snapshot != null)
            {
                SelectEntityAndReport(snapshot.ActionParameters);
            }
        }

        private void ContextManager_WindowChangedHandler(object sender, ContextManager.WindowTypeEventArgs args)
        {
            // Support flags and states are keyed by window type, so a change re-applies the
            // current entity to recompute the report tab and the script.
            if (_windowType == args.WindowType)
                return;
            _windowType = args.WindowType;
            SelectedEntity = _reportSelectionViewModel.SelectedEntity;
        }

        protected override void OnDispose()
        {
            if (_reportSelectionViewModel != null)
            {
                _reportSelectionViewModel.UpdateHandler -= ReportSelection_Updated;
            }
            if (_contextManager != null)
            {
                // Detach all listeners
                _contextManager.WindowTypeChangedHandler -= ContextManager_WindowChangedHandler;
                _contextManager.SnapshotChangedHandler -= ContextManager_SnapshotChangedHandler;
                _contextManager.ParsingStateChangeHandler -= ContextManager_ParsingStateChanged;
                _contextManager.SelectionPropsChangedHandler -= ContextManager_SelectionPropsChangedHandler;
                _contextManager.ContentItemChangedHandler -= ContextManager_ContentItemChanged;

                // The context manager obtained from GetInstance is disposed here after all
                // handlers are detached.
                _contextManager.Dispose();
            }
        }
        #endregion
    }
}
