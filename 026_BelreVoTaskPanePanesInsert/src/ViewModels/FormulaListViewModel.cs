/*
 * Backs a formula picker list. It holds the search text, source filters and five display modes,
 * and sends queries to ServiceManager.GetFormulaList on a background worker, or inline when
 * IsSynchronousSearch is set. It turns the returned Formula records into
 * FormulaDefinitionViewModel items in Formulas. A search usually starts in ExecuteSearch, run by
 * the search command, a filter change, an options change or a newly selected display mode; the
 * completion callback refills the list, resets the selected mode and chooses the empty-result
 * message. The recently used list is a static RecentlyUsedFormulas shared by all instances and is
 * loaded by its own background request. No search runs until SetSourceList has been called, and
 * factory definition changes are posted to the main thread before the matching item is swapped.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// Derives from ViewModelBase, whose OnPropertyChanged every bound property here calls and
    /// whose OnDispose is overridden below to release handlers and child view models.
    /// </summary>
    public class FormulaListViewModel : ViewModelBase
    {
        /// <summary>
        /// The member name is written to, and parsed back from, the registry value
        /// InsertDisplayModeType, so renaming a member makes a stored choice fail to parse and the
        /// constructor then keeps its startMode argument.
        /// </summary>
        public enum DisplayModeType { List, Category, Source, Type, Recent };

        /// <summary>
        /// Row limit for a first-page query in List mode; every other display mode asks with a
        /// limit of -1.
        /// </summary>
        private const int LIST_VIEW_SEARCH_RESULTS = 50;
        /// <summary>
        /// Rows requested per extra page; GetMoreSearchResults passes it to NextPage on the stored
        /// request.
        /// </summary>
        private const int LIST_VIEW_SEARCH_INCREMENT = 50;
        private const int TYPEAHEAD_SEARCH_RESULTS = 10;

        #region Members
        #region Accessors
        public string Header           { get { return BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListHeader; } }

        /// <summary>
        /// Filled once in the constructor, after the starting mode was selected;
        /// FormulaDefinitionChanged swaps the replaced item in every mode listed here.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<DisplayModeViewModel> DisplayModes      { get; set; }
        private DisplayModeViewModel _selectedDisplayMode;
        /// <summary>
        /// Switching modes deselects and clears the old mode, then marks and clears the new one and
        /// runs its refresh: the recent-list reload for the Recent mode, a search for the others.
        /// The choice is then saved to the registry, so the next instance starts in it. Assigning
        /// the instance already selected returns at once, so no refresh or registry write repeats;
        /// assigning null only releases the old mode.
        /// </summary>
        public DisplayModeViewModel  SelectedDisplayMode
        {
            get { return _selectedDisplayMode; }
            set
            {
                if (_selectedDisplayMode == value) return;

                if (_selectedDisplayMode != null)
                {
                    _selectedDisplayMode.IsSelected = false;
                    _selectedDisplayMode.Clear();
                }

                _selectedDisplayMode = value;

                if (_selectedDisplayMode != null)
                {
                    _selectedDisplayMode.IsSelected = true;
                    _selectedDisplayMode.Clear();
                    RefreshDisplay(_selectedDisplayMode);

                    Globals.ApplicationSpecificRegistry.WriteString("InsertDisplayModeType", _selectedDisplayMode.DisplayType.ToString());
                }

                OnPropertyChanged("SelectedDisplayMode");
                // DisplaySuggestedKeyword depends on whether the Recent mode is selected, so it
                // has to be re-raised whenever the mode changes, not only when the keyword does.
                OnPropertyChanged("DisplaySuggestedKeyword");
            }
        }
        public ListDisplayModeViewModel     ListDisplayMode         { get; set; }
        public CategoryDisplayModeViewModel CategoryDisplayMode     { get; set; }
        public SourceDisplayModeViewModel   SourceDisplayMode       { get; set; }
        public TypeDisplayModeViewModel     TypeDisplayMode         { get; set; }
        public RecentDisplayModeViewModel   RecentDisplayMode       { get; set; }
        /// <summary>
        /// Static, so all instances read and write one recently used list; the first constructor
        /// creates it, and later constructors reuse it.
        /// </summary>
        private static RecentlyUsedFormulas RecentFormulas;

        public FiltersViewModel Filter { get; set; }

        /// <summary>
        /// Search results for every mode except Recent; AddFormulas appends items,
        /// FormulaDefinitionChanged replaces them in place, and ClearFormulas unhooks and disposes
        /// them.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<FormulaDefinitionViewModel> Formulas { get; set; }
        /// <summary>
        /// Replaced by each AddFormulas call with the latest response's tree and set to null by
        /// ClearFormulas.
        /// </summary>
        public List<FormulaCategoryInfo> CategoryTree { get; set; }

        /// <summary>
        /// Readonly, so anything bound to CurrentFormulaSelection keeps the same object; the
        /// selection handlers replace its contents through SetFormulas instead.
        /// </summary>
        private readonly FormulaDefinitionSelection _currentFormulaSelection = new FormulaDefinitionSelection();
        public FormulaDefinitionSelection CurrentFormulaSelection { get { return _currentFormulaSelection; } }

        /// <summary>
        /// Reads the static shared list, so every instance sees the same recent items.
        /// </summary>
        public List<FormulaDefinitionViewModel> RecentFormulasList => RecentFormulas.Formulas;

        private string _searchString;
        public string SearchString
        {
            get => _searchString;
            set
            {
                _searchString = value;
                OnPropertyChanged("SearchString");
            }
        }

        private bool _isLoading;
        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                _isLoading = value;
                OnPropertyChanged("IsLoading");
            }
        }

        private bool _resetScroll;
        /// <summary>
        /// Works as a pulse: setting true raises a change with false and then with true, so a
        /// binding reacts every time even when the last value was already true. Setting false is
        /// ignored.
        /// </summary>
        public bool ResetScroll
        {
            get => _resetScroll;
            set
            {
                if (value)
                {
                    _resetScroll = false;
                    OnPropertyChanged("ResetScroll");
                    _resetScroll = true;
                    OnPropertyChanged("ResetScroll");
                }
            }
        }

        /// <summary>
        /// The args of the last query that reached PostProcessSearchRequest. GetMoreSearchResults
        /// pages this same object forward, and SetNoResultMessage reads its flags to pick a
        /// message.
        /// </summary>
        private FormulaListServiceArgs PreviousSearchRequest { get; set; }
        private bool _hasMoreResults;
        /// <summary>
        /// True when the last response was not Complete; it gates GetMoreSearchResults and blanks
        /// the empty-result message.
        /// </summary>
        public bool HasMoreResults
        {
            get { return _hasMoreResults; }
            private set
            {
                _hasMoreResults = value;
                OnPropertyChanged("HasMoreResults");
            }
        }

        private StatusMessageViewModel _noResultStatusMessage;
        public StatusMessageViewModel NoResultStatusMessage
        {
            get => _noResultStatusMessage;
            set
            {
                _noResultStatusMessage = value;
                OnPropertyChanged("NoResultStatusMessage");
            }
        }

        private bool _shouldVirtualizeDisplay;
        /// <summary>
        /// Turned on when a completed request had a Start other than 0, that is a later page, and
        /// off again by the next first-page query.
        /// </summary>
        public bool ShouldVirtualizeDisplay
        {
            get => _shouldVirtualizeDisplay;
            private set
            {
                _shouldVirtualizeDisplay = value;
                OnPropertyChanged("ShouldVirtualizeDisplay");
            }
        }

        /// <summary>
        /// When true, the selected mode queries even with empty search text; it is false while no
        /// mode is selected.
        /// </summary>
        public bool DisplayAllowsEmptySearch => SelectedDisplayMode != null && SelectedDisplayMode.AllowEmptySearch;

        public event EventHandler FormulaSelectionChanged;
        public event EventHandler FormulaInsert;
        public event EventHandler<UseCustomFormulaDefinitionEventArgs> UseCustomFormulaDefinition;
        public event EventHandler FormulaListPopulated;
        public event EventHandler SearchStarted;

        private bool _isSdmEnabled;
        public bool IsSdmEnabled
        {
            get { return _isSdmEnabled; }
            set
            {
                _isSdmEnabled = value;
                OnPropertyChanged("IsSdmEnabled");
            }
        }

        private bool _isMultiDataItemSelectionEnabled;
        public bool IsMultiDataItemSelectionEnabled
        {
            get { return _isMultiDataItemSelectionEnabled; }
            set
            {
                _isMultiDataItemSelectionEnabled = value;
                OnPropertyChanged("IsMultiDataItemSelectionEnabled");
            }
        }

        /// <summary>
        /// Hidden while the Recent mode is selected, since the suggestion comes from a search
        /// response and not from the recent list.
        /// </summary>
        public bool DisplaySuggestedKeyword => !string.IsNullOrEmpty(SuggestedKeyword) && !(SelectedDisplayMode == RecentDisplayMode);

        private string _suggestedKeyword;
        public string SuggestedKeyword
        {
            get { return _suggestedKeyword; }
            set
            {
                _suggestedKeyword = value;
                OnPropertyChanged("SuggestedKeyword");
                OnPropertyChanged("DisplaySuggestedKeyword");
            }
        }

        /// <summary>
        /// Captured from SearchString when a response carries a suggestion, and set to null
        /// together with SuggestedKeyword when it carries none.
        /// </summary>
        private string _originalSearchString;
        public string OriginalSearchString
        {
            get { return _originalSearchString; }
            private set
            {
                _originalSearchString = value;
                OnPropertyChanged("OriginalSearchString");
            }
        }

        private bool _wasKeywordSuggestionSearched;
        public bool WasKeywordSuggestionSearched
        {
            get { return _wasKeywordSuggestionSearched; }
            set
            {
                _wasKeywordSuggestionSearched = value;
                OnPropertyChanged("WasKeywordSuggestionSearched");
            }
        }

        /// <summary>
        /// Copied from each full search response; when true, GetMoreSearchResults also forces
        /// AllSources on the paged request.
        /// </summary>
        private bool _wasKeywordSuggestionAllSourcesSearched;
        public bool WasKeywordSuggestionAllSourcesSearched
        {
            get { return _wasKeywordSuggestionAllSourcesSearched; }
            set
            {
                _wasKeywordSuggestionAllSourcesSearched = value;
                OnPropertyChanged("WasKeywordSuggestionAllSourcesSearched");
            }
        }

        /// <summary>
        /// Required: the constructor throws when it is null. Its Mode supplies the source type,
        /// real-time setting, insert mode and screening flag used to build and validate queries.
        /// </summary>
        private readonly OptionsViewModel Options;

        /// <summary>
        /// When true, PostProcessSearchRequest keeps only results whose names start with RTP_ or
        /// CC_RTP_; this filtering runs after HasMoreResults was taken from the unfiltered
        /// response.
        /// </summary>
        public bool OnlyAllowRtpCodes { get; set; }

        /// <summary>
        /// When true, SearchFormulaList calls the service on the calling thread and invokes the
        /// completion callback directly, with no background worker.
        /// </summary>
        public bool IsSynchronousSearch { get; set; }

        #region Commands
        private ICommand _searchCommand;
        public ICommand SearchCommand
        {
            // Each command is built on first read and cached, so the view binds to one instance
            // per command.
            get { return _searchCommand ?? (_searchCommand = new RelayCommand(o => DoSearch())); }
        }

        private ICommand _selectAllSourcesCommand;
        /// <summary>
        /// Changing the source filters raises FilterChanged, which reruns the search through
        /// OnFilterChanged.
        /// </summary>
        public ICommand SelectAllSourcesCommand => _selectAllSourcesCommand ?? (_selectAllSourcesCommand = new RelayCommand(o => Filter.SelectAllSourceFilters()));

        private ICommand _clearAllSourcesCommand;
        public ICommand ClearAllSourcesCommand => _clearAllSourcesCommand ?? (_clearAllSourcesCommand = new RelayCommand(o => Filter.ClearAllSourceFilters()));
        #endregion

        #region Button Commands
        private ICommand _getMoreResultsCommand;
        public ICommand GetMoreResultsCommand
        {
            get { return _getMoreResultsCommand ?? (_getMoreResultsCommand = new RelayCommand(o => GetMoreSearchResults())); }
        }

        private ICommand _retrySearchWithNonBelrevoRecommended;
        public ICommand RetrySearchWithNonBelrevoRecommended
        {
            // Used as the link of the no-result message after a recommended-only search found
            // nothing; it reruns with all sources forced and the recommended flag off.
            get { return _retrySearchWithNonBelrevoRecommended ?? (_retrySearchWithNonBelrevoRecommended = new RelayCommand(o => ExecuteSearchWithNonBelrevoRecommended())); }
        }

        private ICommand _retrySearchWithAllSourcesCommand;
        public ICommand RetrySearchWithAllSourcesCommand
        {
            // Used as the link of the no-result message after a narrowed source search found
            // nothing.
            get { return _retrySearchWithAllSourcesCommand ?? (_retrySearchWithAllSourcesCommand = new RelayCommand(o => ExecuteSearchWithAllSources())); }
        }

        private ICommand _switchToListViewCommand;
        public ICommand SwitchToListViewCommand
        {
            get { return _switchToListViewCommand ?? (_switchToListViewCommand = new RelayCommand(o => SwitchToListView())); }
        }

        private ICommand _clearSearchCommand;
        public ICommand ClearSearchCommand
        {
            // Clears the text and searches with it empty, which reaches the service only for modes
            // that allow an empty search.
            get { return _clearSearchCommand ?? (_clearSearchCommand = new RelayCommand(o => ClearSearch(true))); }
        }

        private ICommand _launchSdmCommand;
        public ICommand LaunchSdmCommand
        {
            get { return _launchSdmCommand ?? (_launchSdmCommand = new RelayCommand(o => LaunchSdm())); }
        }

        private ICommand _insertFormulaCommand;
        public ICommand InsertFormulaCommand
        {
            // Raises FormulaInsert only; the insertion is done by whoever subscribes to that
            // event.
            get { return _insertFormulaCommand ?? (_insertFormulaCommand = new RelayCommand(o => FormulaInsert?.Invoke(this, EventArgs.Empty))); }
        }
        #endregion
        #endregion

        public bool IsUseCustomFormulaDefinitionEnabled { get; set; }
        #endregion

        /// <summary>
        /// Starts in List mode unless the registry holds a saved mode that parses.
        /// </summary>
        public FormulaListViewModel(OptionsViewModel options)
            : this(options, DisplayModeType.List)
        {
        }

        public FormulaListViewModel(OptionsViewModel options, DisplayModeType startMode)
        {
            IsSdmEnabled = true;
            IsMultiDataItemSelectionEnabled = false;

            // Create visible objects
            Formulas = new System.Collections.ObjectModel.ObservableCollection<FormulaDefinitionViewModel>();

            // The filter and all five modes must exist before SelectDisplay runs below. No query
            // goes out at that point, because ExecuteSearch returns until SetSourceList sets
            // _isInitialized.
            Filter = new FiltersViewModel(new Filters());
            Filter.FilterChanged += OnFilterChanged;

            ListDisplayMode = new ListDisplayModeViewModel(this);
            CategoryDisplayMode = new CategoryDisplayModeViewModel(this);
            SourceDisplayMode = new SourceDisplayModeViewModel(this);
            TypeDisplayMode = new TypeDisplayModeViewModel(this);
            RecentDisplayMode = new RecentDisplayModeViewModel(this);

            // attempt to get the initial display mode
            var lastDisplayMode = Globals.ApplicationSpecificRegistry.ReadString("InsertDisplayModeType");

            DisplayModeType insertDisplayMode;
            // A stored value that parses overrides startMode; a missing or unparsable value leaves
            // the argument in place.
            if (Enum.TryParse(lastDisplayMode, out insertDisplayMode))
            {
                startMode = insertDisplayMode;
            }

            // Created only by the first constructor and shared afterwards; it must exist before
            // SelectDisplay, since starting in Recent mode reads it at once.
            if (RecentFormulas == null)
            {
                RecentFormulas = new RecentlyUsedFormulas();
            }

            // select the starting display option
            SelectDisplay(startMode);

            DisplayModes = new System.Collections.ObjectModel.ObservableCollection<DisplayModeViewModel>
            {
                ListDisplayMode,
                CategoryDisplayMode,
                SourceDisplayMode,
                TypeDisplayMode,
                RecentDisplayMode
            };

            // Starts empty; no query runs on it until SetSourceList has set _isInitialized.
            SearchString = "";

            // Setup the options connection
            if (options == null)
            {
                // This check comes after the first mode selection, so during that selection
                // Options is still null and GenerateFormulaListArg skips setting the insert mode.
                throw new ApplicationException("No options specified");
            }
            Options = options;

            // SetupEventListeners removes this instance's handlers before adding them, so a
            // repeated call still leaves one subscription per event.
            SetupEventListeners();
            // Applies the mode's source list and real-time setting to the filter before any source
            // list arrives.
            RefreshOptions();

            // subscribe  to formula changes in the factory
            FormulaFactory.FormulaDefinitionChanged += OnFactoryFormulaDefinitionChanged;
        }

        /// <summary>
        /// Posts the handling to the main thread, so Formulas and its items are replaced there
        /// whatever thread the factory raised the event on.
        /// </summary>
        private void OnFactoryFormulaDefinitionChanged(object o, FormulaFactory.FormulaDefinitionChangedEventArgs e)
        {
            MainThread.Post(state => FormulaDefinitionChanged(o, e), null);
        }

        public void SetupEventListeners()
        {
            RemoveEventListeners();

            if (Options != null)
            {
                Options.ModeChanged += OnModeChanged;
                Options.ListViewChanged += OnListViewChanged;
            }
        }

        public void RemoveEventListeners()
        {
            if (Options != null)
            {
                Options.ModeChanged -= OnModeChanged;
                Options.ListViewChanged -= OnListViewChanged;
            }
        }

        /// <summary>
        /// Unhooks the static factory event first; a static event holds a reference to its
        /// handler's target, so otherwise this instance would stay reachable and keep being called
        /// after disposal.
        /// </summary>
        protected override void OnDispose()
        {
            FormulaFactory.FormulaDefinitionChanged -= OnFactoryFormulaDefinitionChanged;
            ClearRecentFormulas();
            ClearFormulas();
            RemoveEventListeners();

            Filter.Dispose();
            ListDisplayMode.Dispose();
            CategoryDisplayMode.Dispose();
            SourceDisplayMode.Dispose();
            TypeDisplayMode.Dispose();
            RecentDisplayMode.Dispose();
            base.OnDispose();
        }

        /// <summary>
        /// Must run before any search: it loads the sources, reapplies the mode's source type and
        /// real-time setting, and only then sets _isInitialized. Any search triggered while the
        /// sources load therefore still returns early, and this method starts no search itself.
        /// </summary>
        public void SetSourceList(SourceList sourceList)
        {
            Filter.SetSources(sourceList);
            UpdateSourceType();
            UpdateRealTimeSource();
            _isInitialized = true;
        }

        public void RefreshOptions()
        {
            UpdateSourceType();
            UpdateRealTimeSource();
        }

        private void OnListViewChanged(object sender, EventArgs e)
        {
            UpdateCurrentListing();
        }

        /// <summary>
        /// A mode change can switch both the source list and real-time availability, so the filter
        /// is updated before the listing is rerun.
        /// </summary>
        private void OnModeChanged(object sender, EventArgs e)
        {
            UpdateSourceType();
            UpdateRealTimeSource();
            UpdateCurrentListing();
        }

        /// <summary>
        /// Source types other than Fql and Screening leave the filter's source list as it was.
        /// </summary>
        private void UpdateSourceType()
        {
            if (Options != null && Filter != null)
            {
                if (Options.Mode.SourceType == ModeBase.SourceTypes.Fql)
                {
                    Filter.SetFqlSourceList();
                }
                else if (Options.Mode.SourceType == ModeBase.SourceTypes.Screening)
                {
                    Filter.SetScreeningSourceList();
                }
            }
        }

        private void UpdateRealTimeSource()
        {
            // Turns real-time sources on or off in the filter to match the current mode.
            if (Options.Mode.AllowRealTimeCodes)
            {
                Filter.EnableRealTimeSources();
            }
            else
            {
                Filter.DisableRealTimeSources();
            }
        }

        /// <summary>
        /// Only one of the two calls acts: the recent list reloads when Recent is selected,
        /// otherwise a new search runs.
        /// </summary>
        private void UpdateCurrentListing()
        {
            CheckToRefreshRecentlyUsedList();
            CheckToRefreshSearch();
        }

        /// <summary>
        /// Any filter change reruns the search; exceptions are logged here, so they do not
        /// propagate back into the code that raised FilterChanged.
        /// </summary>
        private void OnFilterChanged(object sender, EventArgs e)
        {
            try
            {
                ExecuteSearch();
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        #region Display Changes
        /// <summary>
        /// Assigning SelectedDisplayMode does the work (clearing, refresh, registry write). A value
        /// outside the enum is logged and the selection is left unchanged.
        /// </summary>
        public void SelectDisplay(DisplayModeType displayModeType)
        {
            switch (displayModeType)
            {
                case DisplayModeType.List:
                    SelectedDisplayMode = ListDisplayMode;
                    break;
                case DisplayModeType.Category:
                    SelectedDisplayMode = CategoryDisplayMode;
                    break;
                case DisplayModeType.Source:
                    SelectedDisplayMode = SourceDisplayMode;
                    break;
                case DisplayModeType.Type:
                    SelectedDisplayMode = TypeDisplayMode;
                    break;
                case DisplayModeType.Recent:
                    SelectedDisplayMode = RecentDisplayMode;
                    break;
                default:
                    TPLogger.Error("Invalid display mode specified");
                    break;
            }
        }

        /// <summary>
        /// Maps the selected instance back to its enum value by reference comparison; throws when
        /// no mode is selected.
        /// </summary>
        public DisplayModeType GetSelectedDisplay()
        {
            if (SelectedDisplayMode == ListDisplayMode)
            {
                return DisplayModeType.List;
            }
            else if (SelectedDisplayMode == CategoryDisplayMode)
            {
                return DisplayModeType.Category;
            }
            else if (SelectedDisplayMode == SourceDisplayMode)
            {
                return DisplayModeType.Source;
            }
            else if (SelectedDisplayMode == TypeDisplayMode)
            {
                return DisplayModeType.Type;
            }
            else if (SelectedDisplayMode == RecentDisplayMode)
            {
                return DisplayModeType.Recent;
            }
            else
            {
                throw new ApplicationException("Unknown display type");
            }
        }
        #endregion

        /// <summary>
        /// The Recent mode is refreshed by CheckToRefreshRecentlyUsedList instead, so it is skipped
        /// here.
        /// </summary>
        private void CheckToRefreshSearch()
        {
            var selected = SelectedDisplayMode;

            if (selected != null && !(selected is RecentDisplayModeViewModel))
            {
                ExecuteSearch();
            }
        }

        /// <summary>
        /// Returns true when Recent is selected and its reload was started; the reload itself
        /// finishes later on a worker.
        /// </summary>
        public bool CheckToRefreshRecentlyUsedList()
        {
            var selected = SelectedDisplayMode;

            if (selected != null && selected is RecentDisplayModeViewModel)
            {
                RefreshRecentlyUsedList();
                return true;
            }

            return false;
        }

        /// <summary>
        /// The current recent entries, serialized to one string, become the search text of a
        /// RecentlyUsed query. Exceptions while starting it are logged.
        /// </summary>
        private void RefreshRecentlyUsedList()
        {
            try
            {
                if (RecentFormulas != null)
                {
                    PopulateRecentFormulaList(RecentFormulas.SerializeFormulasToString());
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        private void RefreshDisplay(DisplayModeViewModel display)
        {
            try
            {
                // The Recent mode first clears every selection, so no formula selected in a search
                // listing stays selected when the recent list is shown.
                if (display is RecentDisplayModeViewModel)
                {
                    DeselectAllFormulas();
                    RefreshRecentlyUsedList();
                    SetNoResultMessage();
                }
                else
                {
                    ExecuteSearch();
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        private void SwitchToListView()
        {
            SelectDisplay(DisplayModeType.List);
        }

        #region Formula Changes
        /// <summary>
        /// Finds the first item with the same name and screening flag, replaces it at the same
        /// index with a view model built from the factory's current definition, swaps it in every
        /// display mode, and restores its selection. A change to a formula that is not listed in
        /// Formulas returns without doing anything.
        /// </summary>
        private void FormulaDefinitionChanged(object sender, FormulaFactory.FormulaDefinitionChangedEventArgs e)
        {
            int index = -1;
            var found = false;

            for (index = 0; index < Formulas.Count; index++)
            {
                if (Formulas[index].Name == e.Name && Formulas[index].IsScreening == e.IsScreening)
                {
                    found = true;
                    break;
                }
            }

            if (!found)
            {
                return;
            }

            var oldVm = Formulas[index];
            var wasSelected = oldVm.IsSelected;
            // Deselecting while the old item is still subscribed means any deselection event it
            // raises still reaches this class before its handlers are removed.
            oldVm.IsSelected = false;

            UnsubscribeToFormula(oldVm);
            oldVm.Dispose();

            var formula = FormulaFactory.GetFormula(e.Name, e.IsScreening);

            var newVm = new FormulaDefinitionViewModel(formula);

            SubscribeToFormula(newVm);

            // Replacing by index keeps the item's position, so the list order is unchanged.
            Formulas[index] = newVm;

            foreach (var displayMode in DisplayModes)
            {
                displayMode.SwapFormulaDefinition(oldVm, newVm);
            }

            // Reselecting only after every display mode holds the new item means the selection
            // handler reads a mode that already contains it.
            if (wasSelected)
            {
                newVm.IsSelected = true;
            }
        }
        #endregion

        /// <summary>
        /// Adds to the shared recent list, then reloads it from the service if Recent is the mode
        /// on show.
        /// </summary>
        public void AddRecentFormula(FormulaDefinitionViewModel vm)
        {
            RecentFormulas.Add(vm);
            CheckToRefreshRecentlyUsedList();
        }

        /// <summary>
        /// The name is validated for the current screening mode; an empty validation result or a
        /// false first entry means nothing is added.
        /// </summary>
        public void AddRecentFormula(string formulaName)
        {
            var validationList = FormulaFactory.Validate(new List<string> { formulaName }, Options.Mode.IsScreening);
            if (validationList.Count == 0 || !validationList[0])
            {
                return;
            }

            var formulaVm = new FormulaDefinitionViewModel(FormulaFactory.GetFormula(formulaName, Options.Mode.IsScreening));
            AddRecentFormula(formulaVm);
        }

        /// <summary>
        /// Marks the list Loaded even for an empty string, so an empty recent list counts as
        /// loaded. Otherwise it clears the entries and requests the formulas in the background; the
        /// items arrive later through AddRecentFormulas, so the list is empty in between.
        /// </summary>
        private void PopulateRecentFormulaList(string recentFormulas)
        {
            RecentFormulas.Loaded = true;
            if (recentFormulas.Length == 0)
            {
                return;
            }

            if (RecentFormulas.Formulas.Count > 0)
            {
                RecentFormulas.Formulas.Clear();
            }

            TPLogger.Info("Populating recently used formula list");

            try
            {
                // generate the args for recently used list
                var args = GenerateFormulaListArg(recentFormulas, FormulaListServiceArgs.SearchModeEnum.RecentlyUsed, 100, false, "RecentlyUsedList", null, false);

                // A worker separate from _searchWorker, so a new search never cancels a
                // recent-list load.
                var searchWorker = new ContextCheckingBackgroundWorker();

                // get the formulas from the fuel service
                searchWorker.DoWork += (o, e) =>
                {
                    e.Result = ServiceManager.GetFormulaList(args);
                };

                // ready process the results
                searchWorker.RunWorkerCompleted += (o, e) =>
                {
                    try
                    {
                        // On error the list stays empty, since it was cleared before the request.
                        if (e.Error != null)
                        {
                            TPLogger.Error("Error fetching recently used formulas", e.Error);
                            return;
                        }

                        var results = e.Result as FormulaListResults;
                        if (results != null)
                        {
                            AddRecentFormulas(results.Formulas);
                            RecentDisplayMode.Reset(); // to get the most recent formulas from the most recent set that comes in
                        }
                    }
                    catch (Exception exception)
                    {
                        TPLogger.Error("Error processing recently used formulas", exception);
                    }
                };

                searchWorker.RunWorkerAsync();
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            // Logged once the request has been started, before any result arrives.
            TPLogger.Info("Finishing populating formula list");
        }

        /// <summary>
        /// Each item gets the same three handlers as search items, so selecting a recent formula
        /// also updates CurrentFormulaSelection.
        /// </summary>
        private void AddRecentFormulas(List<Formula> formulas)
        {
            foreach (var formula in formulas)
            {
                var vm = new FormulaDefinitionViewModel(formula);
                vm.FormulaSelected += OnFormulaDefinitionSelected;
                vm.FormulaDeselected += OnFormulaDefinitionDeselected;
                vm.UseCustomFormulaDefinition += OnUseCustomFormulaDefinition;

                RecentFormulas.Formulas.Add(vm);
            }
        }

        /// <summary>
        /// Returns a copy of the visible list: the search results in every mode except Recent,
        /// which uses the shared recent list.
        /// </summary>
        private List<FormulaDefinitionViewModel> GetTargetFormulaList()
        {
            return SelectedDisplayMode != RecentDisplayMode ? Formulas.AsEnumerable().ToList() : RecentFormulas.Formulas.ToList();
        }

        public void SelectOnlyFormula(string name)
        {
            SelectOnlyFormulas(new List<string> { name });
        }

        /// <summary>
        /// Selects every visible item whose name is in names and deselects all others, writing
        /// IsSelected only where it differs. Names not in the visible list are ignored; an empty
        /// list deselects everything visible.
        /// </summary>
        public void SelectOnlyFormulas(List<string> names)
        {
            var searchList = GetTargetFormulaList();

            foreach (var formula in searchList)
            {
                if (names.Contains(formula.Name))
                {
                    if (!formula.IsSelected)
                    {
                        formula.IsSelected = true;
                    }
                }
                else if (formula.IsSelected)
                {
                    formula.IsSelected = false;
                }
            }
        }

        /// <summary>
        /// Covers both the search results and the recent list, whatever mode is showing.
        /// </summary>
        public void DeselectAllFormulas()
        {
            foreach (var formula in Formulas)
            {
                if (formula.IsSelected)
                {
                    formula.IsSelected = false;
                }
            }

            foreach (var formula in RecentFormulasList)
            {
                if (formula.IsSelected)
                {
                    formula.IsSelected = false;
                }
            }
        }

        /// <summary>
        /// Checks only the list for the current mode, by exact name.
        /// </summary>
        public bool IsFormulaListed(string name)
        {
            var searchList = GetTargetFormulaList();

            foreach (var formula in searchList)
            {
                if (formula.Name == name)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Recomputes the whole selection from the display mode instead of adding the sender, so
        /// CurrentFormulaSelection matches what the mode reports. FormulaSelectionChanged is raised
        /// only when the sender is a FormulaDefinitionViewModel.
        /// </summary>
        private void OnFormulaDefinitionSelected(object sender, EventArgs e)
        {
            try
            {
                var formula = sender as FormulaDefinitionViewModel;
                var currentMode = SelectedDisplayMode;

                if (currentMode != null)
                {
                    CurrentFormulaSelection.SetFormulas(currentMode.GetSelectedFormulas());
                }

                if (formula != null && FormulaSelectionChanged != null)
                {
                    FormulaSelectionChanged(this, EventArgs.Empty);
                }

            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Same recompute as on selection; the event is raised in both directions, so subscribers
        /// can read CurrentFormulaSelection after either.
        /// </summary>
        private void OnFormulaDefinitionDeselected(object sender, EventArgs e)
        {
            try
            {
                var formula = sender as FormulaDefinitionViewModel;
                var currentMode = SelectedDisplayMode;

                if (currentMode != null)
                {
                    CurrentFormulaSelection.SetFormulas(currentMode.GetSelectedFormulas());
                }

                if (formula != null && FormulaSelectionChanged != null)
                {
                    FormulaSelectionChanged(this, EventArgs.Empty);
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Reruns the listing only when a previous query exists and was made for a different insert
        /// mode from the one Options now has; with no previous query nothing happens.
        /// </summary>
        public void SearchIfModeChanged()
        {
            if (PreviousSearchRequest != null && !PreviousSearchRequest.CheckInsertModeEnum(Options.Mode.FormulaListMode))
            {
                UpdateCurrentListing();
            }
        }

        /// <summary>
        /// Used after a full search: replaces the items, resets the selected mode and its
        /// empty-result message, pulses ResetScroll, then raises FormulaListPopulated.
        /// </summary>
        public void ResetFormulaList(FormulaListResults results)
        {
            ClearFormulas();
            AddFormulas(results);

            // Start the new results off at the top
            ResetCurrentDisplay();
            ResetScroll = true;
            FormulaListPopulated?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Builds query args in layers: filter flags and library lists first, then the forced
        /// overrides, then display mode, insert mode and paging. Example: a filter with every
        /// source checked plus forceAllSources and the last parameter true gives AllSources true,
        /// NoSources false and the recommended flag false, whatever the filter said. With filters
        /// null only the force flags decide the sources.
        /// </summary>
        public FormulaListServiceArgs GenerateFormulaListArg(
            string searchString,
            FormulaListServiceArgs.SearchModeEnum mode,
            int limit,
            bool forceAllSources,
            string logType,
            FiltersViewModel filters,
            bool forceBelrevoRecommendedOff)
        {
            // Build the search arguments from the current filters
            var args = new FormulaListServiceArgs(searchString);

            if (filters != null)
            {
                args.BelrevoRecommended = filters.BelrevoRecommended;
                args.PersonalFavorite = filters.PersonalFavorite;
                args.ClientFavorite = filters.ClientFavorite;

                // A partial selection sets neither AllSources nor NoSources.
                if (filters.AllChecked)
                {
                    args.AllSources = true;
                }
                else if (filters.NoneChecked)
                {
                    args.NoSources = true;
                }

                args.Libraries = filters.LibraryList;
                args.ExcludeLibraries = filters.DisabledLibraryList;
            }

            // Forcing all sources also clears NoSources, so a filter with nothing checked still
            // searches everything.
            if (forceAllSources)
            {
                args.AllSources = true;
                args.NoSources = false;
            }

            // The Recent mode matches none of these branches, so its args keep whatever display
            // mode FormulaListServiceArgs starts with.
            if (ListDisplayMode.IsSelected)
            {
                args.SetDisplayModeEnum(FormulaListServiceArgs.DisplayModeEnum.List);
            }
            else if (CategoryDisplayMode.IsSelected)
            {
                args.SetDisplayModeEnum(FormulaListServiceArgs.DisplayModeEnum.Category);
            }
            else if (SourceDisplayMode.IsSelected)
            {
                args.SetDisplayModeEnum(FormulaListServiceArgs.DisplayModeEnum.Source);
            }
            else if (TypeDisplayMode.IsSelected)
            {
                args.SetDisplayModeEnum(FormulaListServiceArgs.DisplayModeEnum.Type);
            }

            if (forceBelrevoRecommendedOff)
            {
                args.BelrevoRecommended = false;
            }

            if (Options != null)
            {
                args.SetInsertModeEnum(Options.Mode.FormulaListMode);
            }

            // Generated args always ask for the first page; later pages come from NextPage on the
            // stored request.
            args.Start = 0;
            args.Limit = limit;
            args.LogType = logType;
            args.SetSearchModeEnum(mode);
            args.TopFormulaGroup = SidebarSettings.TopFormulaGroup.Value.ToString();

            return args;
        }

        /// <summary>
        /// Entry point for the search command; it behaves like ExecuteSearch, including the early
        /// return before SetSourceList.
        /// </summary>
        public void DoSearch()
        {
            ExecuteSearch();
        }

        private void SubscribeToFormula(FormulaDefinitionViewModel formula)
        {
            formula.FormulaSelected += OnFormulaDefinitionSelected;
            formula.FormulaDeselected += OnFormulaDefinitionDeselected;
            formula.UseCustomFormulaDefinition += OnUseCustomFormulaDefinition;
        }

        private void UnsubscribeToFormula(FormulaDefinitionViewModel formula)
        {
            formula.FormulaSelected -= OnFormulaDefinitionSelected;
            formula.FormulaDeselected -= OnFormulaDefinitionDeselected;
            formula.UseCustomFormulaDefinition -= OnUseCustomFormulaDefinition;
        }

        /// <summary>
        /// Requests each preemptive formula from the factory on a background worker and discards
        /// the results, so the calls matter only for what FormulaFactory does with them. Nothing
        /// waits for it, and an exception stops the loop and is logged.
        /// </summary>
        private void ConductPreemtiveRequests(FormulaListResults formulaListResults)
        {
            if (formulaListResults == null ||
                formulaListResults.PreemptiveArgs == null ||
                !formulaListResults.PreemptiveArgs.Any())
            {
                return;
            }

            var searchWorker = new ContextCheckingBackgroundWorker();
            searchWorker.DoWork += (o, e) =>
            {
                try
                {
                    foreach (var preemptiveArg in formulaListResults.PreemptiveArgs)
                    {
                        FormulaFactory.GetFormula(preemptiveArg.Name, preemptiveArg.IsScreening, true);
                    }
                }
                catch (Exception exception)
                {
                    TPLogger.Error("Error getting preemptive formulas ", exception);
                }
            };

            searchWorker.RunWorkerAsync();
        }

        /// <summary>
        /// Appends and never clears, so a later page adds to the list; CategoryTree is replaced by
        /// the tree of whichever response came last.
        /// </summary>
        private void AddFormulas(FormulaListResults formulaListResults)
        {
            foreach (var form in formulaListResults.Formulas)
            {
                var vm = new FormulaDefinitionViewModel(form) { IsUseCustomFormulaDefinitionEnabled = IsUseCustomFormulaDefinitionEnabled };

                SubscribeToFormula(vm);

                Formulas.Add(vm);
            }

            CategoryTree = formulaListResults.CategoryTree;
        }

        /// <summary>
        /// Handlers are removed before disposal, so disposed items no longer call into this class;
        /// DeselectAllFormulas then also clears selections in the recent list.
        /// </summary>
        private void ClearFormulas()
        {
            foreach (var form in Formulas)
            {
                UnsubscribeToFormula(form);
                form.Dispose();
            }

            Formulas.Clear();

            DeselectAllFormulas();

            CategoryTree = null;
        }

        /// <summary>
        /// Runs at disposal: removes this instance's handlers from each recent item and disposes
        /// it.
        /// </summary>
        private void ClearRecentFormulas()
        {
            foreach (var form in RecentFormulasList)
            {
                form.FormulaSelected -= OnFormulaDefinitionSelected;
                form.FormulaDeselected -= OnFormulaDefinitionDeselected;
                form.UseCustomFormulaDefinition -= OnUseCustomFormulaDefinition;
                form.Dispose();
            }
        }

        /// <summary>
        /// Chooses the empty-list message. Empty text in a mode that needs text gives the search
        /// prompt; with no previous request the message is left as it was. A blank message is used
        /// when the last query had no text and no favorites or recommended filter, when more pages
        /// exist, when it was a later page, or when the mode shows any formula.
        /// </summary>
        private void SetNoResultMessage()
        {
            var selectedDisplay = SelectedDisplayMode;
            if (selectedDisplay == null)
                return;

            // If there is no search string, set the standard prompt
            if (string.IsNullOrEmpty(SearchString) && !DisplayAllowsEmptySearch)
            {
                NoResultStatusMessage = new StatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListSearchPrompt);
                return;
            }

            // Else we had a search string, which resulted in no status
            if (PreviousSearchRequest == null)
                return;

            var favorites = PreviousSearchRequest.ClientFavorite ||
                            PreviousSearchRequest.PersonalFavorite;
            var belrevoRecommended = PreviousSearchRequest.BelrevoRecommended;
            var allSources = PreviousSearchRequest.AllSources;
            if ((string.IsNullOrEmpty(PreviousSearchRequest.SearchString) && !(favorites || belrevoRecommended)) ||
                HasMoreResults || // If we could get more data, don't display the prompt
                PreviousSearchRequest.Start > 0 || // If we're on not the first page, don't display the prompt
                selectedDisplay.FormulaCount != 0)
            {
                NoResultStatusMessage = new StatusMessageViewModel();
                return;
            }

            // Example: text searched with the recommended flag on, no favorites, a partial source
            // selection and zero results; AllSources is false, so FormulaListNoResultFRAllSources1
            // is paired with FormulaListNoResultFRAllSources3 and a link that reruns without the
            // recommendation.
            if (belrevoRecommended)
            {
                if (favorites)
                {
                    NoResultStatusMessage = new StatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultFRFav);
                }
                else
                {
                    if (allSources)
                    {
                        NoResultStatusMessage = new ClickHereStatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultFRAllSources1,
                            BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultFRAllSources2,
                            RetrySearchWithNonBelrevoRecommended);
                    }
                    else
                    {
                        NoResultStatusMessage = new ClickHereStatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultFRAllSources1,
                            BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultFRAllSources3,
                            RetrySearchWithNonBelrevoRecommended);
                    }
                }
            }
            else
            {
                // Without the recommended flag, a narrowed search offers the all-sources retry;
                // after an all-sources search the Category mode offers a switch to List mode, and
                // other modes get a plain message.
                if (favorites)
                {
                    NoResultStatusMessage = new StatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultFav);
                }
                else
                {
                    if (allSources)
                    {
                        if (CategoryDisplayMode.IsSelected)
                        {
                            NoResultStatusMessage = new ClickHereStatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultCat1,
                                BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultCat2,
                                SwitchToListViewCommand);
                        }
                        else
                        {
                            NoResultStatusMessage = new StatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.FormulaListNoResultAllSources);
                        }
                    }
                    else
                    {
                        NoResultStatusMessage = new ClickHereStatusMessageViewModel(BelreVo.TaskPane.Panes.Insert.Properties.Resources.NoMatchesFound,
                            BelreVo.TaskPane.Panes.Insert.Properties.Resources.ClickForAllSourcesMsg,
                            RetrySearchWithAllSourcesCommand);
                    }
                }
            }
        }

        /// <summary>
        /// Resets the selected display mode, then recomputes the empty-result message from the
        /// updated list; nothing happens while no mode is selected.
        /// </summary>
        private void ResetCurrentDisplay()
        {
            var selected = SelectedDisplayMode;
            if (selected == null)
                return;

            selected.Reset();
            SetNoResultMessage();
        }

        /// <summary>
        /// Completion callback for full searches. Errors, cancellation and a missing result are
        /// logged and leave the list as ExecuteSearch cleared it. Otherwise it stores the
        /// lower-cased suggested keyword with the text it came from, prepopulates validity for each
        /// listed name, replaces the list and starts the preemptive requests.
        /// </summary>
        private void SearchFormulaListCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (e.Error != null)
                {
                    TPLogger.Error("Error during formula list search", e.Error);
                    return;
                }
                if (e.Cancelled)
                {
                    TPLogger.Info("Formula list search cancelled");
                    return;
                }

                var formulaListResults = e.Result as FormulaListResults;
                if (formulaListResults == null)
                {
                    TPLogger.Warn("No results returned from formula list search");
                    return;
                }

                if (formulaListResults.SuggestedMatch != null)
                {
                    SuggestedKeyword = formulaListResults.SuggestedMatch.ToLower();
                    OriginalSearchString = SearchString;
                }
                else
                {
                    SuggestedKeyword = null;
                    OriginalSearchString = null;
                }

                WasKeywordSuggestionSearched = formulaListResults.WasSuggestionSearched;
                WasKeywordSuggestionAllSourcesSearched = formulaListResults.WasSuggestionAllSourcesSearched;

                // prepopulate the validition status of the listed formulas
                foreach (var formulaResult in formulaListResults.Formulas)
                {
                    FormulaFactory.PrepopulateValidity(formulaResult.Name, true, Options.Mode.IsScreening);
                }

                ResetFormulaList(formulaListResults);
                ConductPreemtiveRequests(formulaListResults);
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Completion callback for paging: appends the new page to the existing items and leaves
        /// the suggestion fields and scroll position alone.
        /// </summary>
        private void AddToFormulaList(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (e.Error != null)
                {
                    TPLogger.Error("Error during formula list search", e.Error);
                    return;
                }
                if (e.Cancelled)
                {
                    TPLogger.Info("Formula list search cancelled");
                    return;
                }

                var formulaListResults = e.Result as FormulaListResults;
                if (formulaListResults == null)
                {
                    TPLogger.Warn("No results returned from formula list search");
                    return;
                }

                AddFormulas(formulaListResults);

                ResetCurrentDisplay();
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Clears the items and paging state, then stops with the prompt when the text is empty and
        /// the mode needs text. Example: in List mode the limit is 50 (LIST_VIEW_SEARCH_RESULTS);
        /// in the Category, Source or Type mode it is -1.
        /// </summary>
        private void ExecuteSearch()
        {
            try
            {
                if (!_isInitialized)
                {
                    return;
                }

                ClearFormulas();
                HasMoreResults = false;

                // If there is an empty search string, display no results and return
                if (string.IsNullOrEmpty(SearchString) && !DisplayAllowsEmptySearch)
                {
                    SetNoResultMessage();
                    return;
                }

                // only limit the list view. other display modes, return as much as possible
                var limit = -1;
                if (ListDisplayMode.IsSelected)
                {
                    limit = LIST_VIEW_SEARCH_RESULTS;
                }

                // Raised only when a query will actually be sent, before the args are built.
                SearchStarted?.Invoke(this, EventArgs.Empty);

                // Build the search arguments from the current filters
                var args = GenerateFormulaListArg(SearchString, FormulaListServiceArgs.SearchModeEnum.Query, limit, false, "Search", Filter, false);

                // In async mode the message is set right after the worker starts, from the
                // previous request's flags and the just-cleared list; ResetCurrentDisplay sets it
                // again once the results arrive.
                SearchFormulaList(args, SearchFormulaListCompleted, true);

                // Set No Result message
                SetNoResultMessage();
            }
            catch (Exception exception)
            {
                TPLogger.Error("Error executing search", exception);
            }
        }

        /// <summary>
        /// Unlike ExecuteSearch it has no _isInitialized or empty-text check and does not raise
        /// SearchStarted.
        /// </summary>
        private void ExecuteSearchWithNonBelrevoRecommended()
        {
            try
            {
                ClearFormulas();
                HasMoreResults = false;

                // Click here, so we will search for all sources Without BelrevoRecommended
                var limit = -1;
                if (ListDisplayMode.IsSelected)
                {
                    limit = LIST_VIEW_SEARCH_RESULTS;
                }

                // Build the search arguments from the current filters
                var args = GenerateFormulaListArg(SearchString, FormulaListServiceArgs.SearchModeEnum.Query, limit, true, "RetryWithNonBelrevoRecommended", Filter, true);

                SearchFormulaList(args, SearchFormulaListCompleted, true);
            }
            catch (Exception exception)
            {
                TPLogger.Error("Error retrying search with all sources and BelrevoRecommended off", exception);
            }
        }

        /// <summary>
        /// When no source is checked it only selects every source filter and starts no query
        /// itself; otherwise it queries with all sources forced, leaving the filter's checks
        /// unchanged.
        /// </summary>
        private void ExecuteSearchWithAllSources()
        {
            try
            {
                ClearFormulas();
                HasMoreResults = false;

                // Click here, so we will search for all sources
                if (Filter.NoneChecked)
                {
                    Filter.SelectAllSourceFilters();
                }
                else
                {
                    var limit = -1;
                    if (ListDisplayMode.IsSelected)
                    {
                        limit = LIST_VIEW_SEARCH_RESULTS;
                    }

                    // Build the search arguments from the current filters
                    var args = GenerateFormulaListArg(SearchString, FormulaListServiceArgs.SearchModeEnum.Query, limit, true, "RetryWithAllSources", Filter, false);
                    SearchFormulaList(args, SearchFormulaListCompleted, true);
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error("Error retrying search with all sources", exception);
            }
        }

        /// <summary>
        /// Both paths run PostProcessSearchRequest before the callback, so PreviousSearchRequest
        /// and HasMoreResults are current when the callback reads them.
        /// </summary>
        private void SearchFormulaList(FormulaListServiceArgs args, RunWorkerCompletedEventHandler postSearchCallback, bool showLoading)
        {
            if (IsSynchronousSearch)
            {
                SearchFormulaListSync(args, postSearchCallback, showLoading);
            }
            else
            {
                SearchFormulaListAsync(args, postSearchCallback, showLoading);
            }
        }

        /// <summary>
        /// Starting a search cancels the previous worker, so only the newest one reaches its
        /// callback; the work checks CancellationPending after each step. PostProcessSearchRequest
        /// runs on the worker thread.
        /// </summary>
        private void SearchFormulaListAsync(FormulaListServiceArgs args, RunWorkerCompletedEventHandler postSearchCallback, bool showLoading)
        {
            TPLogger.Info("Starting search");

            try
            {
                if (_searchWorker != null)
                {
                    _searchWorker.CancelAsync();
                }

                _searchWorker = new ContextCheckingBackgroundWorker();
                _searchWorker.WorkerSupportsCancellation = true;
                _searchWorker.DoWork += (o, e) =>
                {
                    // Cancel starts true and is cleared only at the end, so every early return
                    // counts as cancelled and the completion skips the callback.
                    e.Cancel = true;
                    var worker = o as BackgroundWorker;
                    if (worker != null && worker.CancellationPending) return;

                    ChangeFavoriteBuffer.FlushSynchronousFavoriteRequest();

                    var results = ServiceManager.GetFormulaList(args);

                    if (worker != null && worker.CancellationPending) return;
                    // Process the previous search

                    PostProcessSearchRequest(args, results);

                    if (worker != null && worker.CancellationPending) return;

                    e.Result = results;
                    e.Cancel = false;
                };
                _searchWorker.RunWorkerCompleted += (o, e) =>
                {
                    try
                    {
                        // Rethrowing sends worker errors to the catch below, which also clears
                        // IsLoading.
                        if (e.Error != null)
                            throw e.Error;
                        // A cancelled worker leaves IsLoading alone; the newer search that
                        // cancelled it has already set it.
                        if (e.Cancelled)
                            return;

                        IsLoading = false;

                        postSearchCallback(o, e);
                    }
                    catch (Exception exception)
                    {
                        TPLogger.Error("Error invoking search", exception);
                        IsLoading = false;
                    }
                };

                IsLoading = showLoading;
                _searchWorker.RunWorkerAsync();
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            TPLogger.Debug("Made async search request");
        }

        /// <summary>
        /// Runs the same steps on the caller's thread and builds a RunWorkerCompletedEventArgs, so
        /// both completion callbacks serve either path. Any exception, including one from the
        /// callback, is logged and clears IsLoading.
        /// </summary>
        private void SearchFormulaListSync(FormulaListServiceArgs args, RunWorkerCompletedEventHandler postSearchCallback, bool showLoading)
        {
            TPLogger.Info("Starting search");

            try
            {
                IsLoading = showLoading;

                ChangeFavoriteBuffer.FlushSynchronousFavoriteRequest();

                var results = ServiceManager.GetFormulaList(args);

                // Process the previous search
                PostProcessSearchRequest(args, results);

                var eventArgs = new RunWorkerCompletedEventArgs(results, null, false);

                IsLoading = false;
                postSearchCallback(this, eventArgs);
            }
            catch (Exception exception)
            {
                TPLogger.Error("Error invoking post search callback", exception);
                IsLoading = false;
            }
        }

        /// <summary>
        /// HasMoreResults comes from the unfiltered response, so with OnlyAllowRtpCodes a page
        /// filtered down to nothing can still report more results.
        /// </summary>
        private void PostProcessSearchRequest(FormulaListServiceArgs request, FormulaListResults results)
        {
            PreviousSearchRequest = request;

            HasMoreResults = !results.Complete;
            ShouldVirtualizeDisplay = request.Start != 0;

            if (OnlyAllowRtpCodes)
            {
                results.Formulas = results.Formulas.Where(formulaResult => formulaResult.Name.StartsWith("RTP_") || formulaResult.Name.StartsWith("CC_RTP_")).ToList();
            }
        }

        /// <summary>
        /// Pages only in List mode and only when more results exist. It edits PreviousSearchRequest
        /// itself, so a suggested keyword or forced all-sources stays in the stored request for
        /// later pages. Example: after a first page of 50, NextPage gets 50
        /// (LIST_VIEW_SEARCH_INCREMENT) and AddToFormulaList appends the returned rows.
        /// </summary>
        private void GetMoreSearchResults()
        {
            TPLogger.Info("Starting getting more results");

            try
            {
                if (!HasMoreResults)
                {
                    return;
                }

                if (!ListDisplayMode.IsSelected)
                {
                    return;
                }

                var args = PreviousSearchRequest;

                if (!string.IsNullOrEmpty(SuggestedKeyword))
                {
                    args.SearchString = SuggestedKeyword;
                }

                if (WasKeywordSuggestionAllSourcesSearched)
                {
                    args.AllSources = true;
                }

                // Show the next section
                args.NextPage(LIST_VIEW_SEARCH_INCREMENT);

                SearchFormulaList(args, AddToFormulaList, false);
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            TPLogger.Info("Finishing getting more results");
        }

        /// <summary>
        /// The most recent async search worker; the next search cancels it before replacing it.
        /// </summary>
        private BackgroundWorker _searchWorker;
        /// <summary>
        /// False until SetSourceList runs; ExecuteSearch returns at once while it is false.
        /// </summary>
        private bool _isInitialized;

        /// <summary>
        /// With doEmptySearch false no query runs: the items, paging state and previous request are
        /// cleared, so SetNoResultMessage shows the prompt or keeps the last message.
        /// </summary>
        public void ClearSearch(bool doEmptySearch)
        {
            SearchString = "";
            if (doEmptySearch)
            {
                ExecuteSearch();
            }
            else
            {
                ClearFormulas();
                ResetCurrentDisplay();

                PreviousSearchRequest = null;
                HasMoreResults = false;
            }
        }

        /// <summary>
        /// Logs the launch event, then calls Coi.ExecuteCoiAction with the action name; failures
        /// are logged and not rethrown.
        /// </summary>
        private void LaunchSdm()
        {
            TPLogger.LogSidebarEvent("SourceDocumentManagerLaunched", null);

            try
            {
                Coi.ExecuteCoiAction("RalroMexExcel.LaunchSourceDocumentManager");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Re-raises an item's request with this view model as the sender and the same args.
        /// </summary>
        private void OnUseCustomFormulaDefinition(object sender, UseCustomFormulaDefinitionEventArgs e)
        {
            UseCustomFormulaDefinition?.Invoke(this, e);
        }
    }
}
