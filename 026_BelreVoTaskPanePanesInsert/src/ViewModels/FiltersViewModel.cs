/*
 * Holds the filter state of the formula list. Three favourite/recommended toggles are persisted
 * one by one through Globals.ApplicationSpecificRegistry. A tree of source checkboxes has its
 * unchecked leaves saved through ServiceManager, under a key chosen by the host Office
 * application. Changes raise FilterChanged, which this class also handles itself to recompute
 * AllSources, NoSources and SomeSources. Checkbox edits save through a BufferedEventFirer, and
 * disposal flushes a pending save synchronously before the sources are torn down. Bulk operations
 * detach the per-source PropertyChanged handler while changing many sources, then issue one save
 * and one event.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FiltersViewModel : ViewModelBase
    {
        private readonly Filters _filters;
        /// <summary>
        /// When true, SaveFilters() and SaveFiltersSynchronously do nothing; SaveFilters(object,
        /// EventArgs) does not consult it.
        /// </summary>
        public bool DoNotSaveFilters {get;set;}
        /// <summary>
        /// Appended after every unchecked source name by BuildFiltersString, so a saved string such
        /// as "A|C|" always ends with it.
        /// </summary>
        private const char SourceDelimeter = '|';
        /// <summary>
        /// Setting keys for the unchecked-source string, one per host application; the save methods
        /// pick one by Globals.OfficeAppInfo.Name.
        /// </summary>
        private string ExcelAppDocString = "UncheckedSourceList";
        private string PPTAppDocString = "PPTUncheckedSourceList";
        private string WordAppDocString = "WordUncheckedSourceList";

        //// Used for buffered saving of filters.
        private readonly BufferedEventFirer _bufferedSaveFilters;
        
        public FiltersViewModel(Filters filters)
        {
            // A null argument is replaced by an empty Filters so the properties below never
            // dereference null.
            _filters = filters ?? new Filters();
            bool ea;
            // Registry values override the passed-in Filters only when they parse as a bool.
            // bool.ToString writes "True"/"False", which TryParse reads back; a missing or
            // malformed entry leaves the model's value unchanged.
            if (bool.TryParse(Globals.ApplicationSpecificRegistry.ReadString("FiltersClientFavorites"), out ea))
            {
                _filters.ClientFavorite = ea;
            }

            bool eb;
            if (bool.TryParse(Globals.ApplicationSpecificRegistry.ReadString("FiltersPersonalFavorites"), out eb))
            {
                _filters.PersonalFavorite = eb;
            }

            bool ec;
            if (bool.TryParse(Globals.ApplicationSpecificRegistry.ReadString("FiltersBelreVoRecommended"), out ec))
            {
                _filters.BelreVoRecommended = ec;
            }

            Sources = new ObservableCollection<SourceFilterViewModel>();
            // This subscription makes every FilterChanged raise also recompute the aggregate
            // source flags; OnDispose removes it.
            FilterChanged += UpdateSourceStates;

            // The buffer wraps SaveFilters, so frequent checkbox edits collapse into fewer service
            // calls.
            this._bufferedSaveFilters = new BufferedEventFirer(SaveFilters, 5000);
        }

        protected override void OnDispose()
        {
            // Flushes a pending buffered save before ClearSources empties Sources. In the other
            // order, BuildFiltersString would see an empty collection and save nothing unchecked.
            this.SaveFiltersSynchronously();

            ClearSources();
            FilterChanged -= UpdateSourceStates;
            base.OnDispose();
        }

        public bool BelrevoRecommended
        {
            get
            {
                return _filters.BelreVoRecommended;
            }
            set
            {
                // Registry write, FilterChanged and PropertyChanged happen only on an actual
                // change, so setting the same value again is a no-op.
                if (_filters.BelreVoRecommended != value)
                {
                    _filters.BelreVoRecommended = value;
                    Globals.ApplicationSpecificRegistry.WriteString("FiltersBelreVoRecommended",
                        value.ToString());
                    OnFilterChanged();
                    OnPropertyChanged("BelrevoRecommended");
                }
            }
        }

        public bool PersonalFavorite
        {
            get
            {
                return _filters.PersonalFavorite;
            }
            set
            {
                if (_filters.PersonalFavorite != value)
                {
                    _filters.PersonalFavorite = value;
                    Globals.ApplicationSpecificRegistry.WriteString("FiltersPersonalFavorites", value.ToString());
                    // UpdateFavoriteProperties raises FilterChanged and notifies both favourites
                    // and the three image flags, since each flag depends on both values.
                    UpdateFavoriteProperties();
                    if (value)
                    {
                        // Only switching the filter on is logged.
                        TPLogger.LogSidebarEvent("Personal Favorite Filter applied");
                    }
                }
            }
        }

        public bool ClientFavorite
        {
            get
            {
                return _filters.ClientFavorite;
            }
            set
            {
                if (_filters.ClientFavorite != value)
                {
                    _filters.ClientFavorite = value;
                    Globals.ApplicationSpecificRegistry.WriteString("FiltersClientFavorites", value.ToString());
                    UpdateFavoriteProperties();

                    if (value)
                    {
                        TPLogger.LogSidebarEvent("Client Favorite Filter applied");    
                    }
                }
            }
        }

        public void ClearFavorites()
        {
            // Resets both favourites through the model rather than the setters, so listeners get
            // one round of notifications and nothing is logged. When both are already false,
            // nothing happens.
            if (_filters.ClientFavorite || _filters.PersonalFavorite)
            {
                _filters.ClientFavorite = false;
                _filters.PersonalFavorite = false;
                Globals.ApplicationSpecificRegistry.WriteString("FiltersClientFavorites", false.ToString());
                Globals.ApplicationSpecificRegistry.WriteString("FiltersPersonalFavorites", false.ToString());
                UpdateFavoriteProperties();
            }
        }

        private void UpdateFavoriteProperties()
        {
            OnFilterChanged();
            OnPropertyChanged("PersonalFavorite");
            OnPropertyChanged("ClientFavorite");
            OnPropertyChanged("ShowPersonalImage");
            OnPropertyChanged("ShowClientImage");
            OnPropertyChanged("ShowBothFavImage");
        }

        /// <summary>
        /// At most one of the three image flags is true: both favourites on gives ShowBothFavImage,
        /// exactly one on gives its own flag, and both off gives none.
        /// </summary>
        public bool ShowBothFavImage
        {
            get { return PersonalFavorite && ClientFavorite; }
        }

        public bool ShowPersonalImage
        {
            get { return PersonalFavorite && !ClientFavorite; }
        }

        public bool ShowClientImage
        {
            get { return ClientFavorite && !PersonalFavorite; }
        }

        public ObservableCollection<SourceFilterViewModel> Sources { get; set; }

        public void SelectAllSourceFilters()
        {
            foreach (var sourceFilter in this.Sources)
            {
                // The pseudo "SelectAllNone" row is skipped because its Enabled stays null.
                // Detaching the handler while Enabled changes keeps VmPropertyChanged from saving
                // and raising FilterChanged once per source; one save and one event follow the
                // loop.
                if (sourceFilter.Name != "SelectAllNone")
                {
                    sourceFilter.PropertyChanged -= this.VmPropertyChanged;
                    sourceFilter.Enabled = true;
                    sourceFilter.PropertyChanged += this.VmPropertyChanged;
                }
            }

            this.SaveFilters();
            this.OnFilterChanged();
        }

        public void ClearAllSourceFilters()
        {
            foreach (var sourceFilter in this.Sources)
            {
                if (sourceFilter.Name != "SelectAllNone")
                {
                    sourceFilter.PropertyChanged -= this.VmPropertyChanged;
                    sourceFilter.Enabled = false;
                    sourceFilter.PropertyChanged += this.VmPropertyChanged;
                }
            }

            this.SaveFilters();
            this.OnFilterChanged();
        }

        public void DisableRealTimeSources()
        {
            foreach (SourceFilterViewModel source in this.Sources)
            {
                // Only top-level sources whose names start with "Real-Time" are hidden.
                // UpdateSourceStates then recomputes the aggregate flags, which count visible
                // sources only.
                if (source.Name.StartsWith("Real-Time"))
                {
                    source.PropertyChanged -= this.VmPropertyChanged;
                    source.Visible = false;
                    source.PropertyChanged += this.VmPropertyChanged;
                }
            }
            this.UpdateSourceStates();
        }

        public void EnableRealTimeSources()
        {
            foreach (SourceFilterViewModel source in this.Sources)
            {
                if (source.Name.StartsWith("Real-Time"))
                {
                    source.PropertyChanged -= this.VmPropertyChanged;
                    source.Visible = true;
                    source.PropertyChanged += this.VmPropertyChanged;
                }
            }

            this.UpdateSourceStates();
        }

        /// <summary>
        /// This method can be invoked at any time when filters need to be saved.  This is a "smart save",
        /// that is, it buffers repeated calls.  That is, if the call to this method is made very frequently,
        /// the delay timer below will kick in and you will not actually see repeated saving operations.  This
        /// is to avoid unnecessary network operation that can cause other functionality to slow down.
        /// </summary>
        public void SaveFilters()
        {
            try
            {
                if (!this.DoNotSaveFilters)
                {
                    this._bufferedSaveFilters.FireEvent(this, EventArgs.Empty);    
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            } 
        }

        /// <summary>
        /// This method will actually save the filters to a persisted location.  Although this is a public
        /// method, other code should ideally use <see cref="SaveFilters()" />.
        /// </summary>
        /// <param name="sender">Not used at the moment.</param>
        /// <param name="e">Not used at the moment.</param>
        public void SaveFilters(object sender, EventArgs e)
        {
            try
            {
                var settings = new Dictionary<string, string>();
                // The dictionary gets one entry keyed by host, and hosts other than the three
                // named fall back to the Excel key.
                if (Globals.OfficeAppInfo.Name == "Microsoft Excel")
                {
                    settings[this.ExcelAppDocString] = BuildFiltersString(Sources).ToString();
                }
                else if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
                {
                    settings[this.PPTAppDocString] = BuildFiltersString(Sources).ToString();
                }
                else if (Globals.OfficeAppInfo.Name == "Microsoft Word")
                {
                    settings[this.WordAppDocString] = BuildFiltersString(Sources).ToString();
                }
                else
                {
                    settings[this.ExcelAppDocString] = BuildFiltersString(Sources).ToString();
                }

                //// The information above is saved in an asynchronous manner, so as to reduce the UI blocking that
                //// often occurs with network requests.
                var worker = new ContextCheckingBackgroundWorker();
                // Settings are built on the calling thread before the worker starts, so the
                // background delegate uses only the captured dictionary and never reads Sources.
                worker.DoWork += delegate
                {
                    ServiceManager.SaveSettings(new SaveSettingsServiceArgs(settings));
                };
                worker.RunWorkerAsync();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Recursively collects UniqueName plus delimiter for each leaf with no SubSources whose
        /// Enabled is exactly false. Parents contribute only through their children, null Enabled
        /// is not counted as unchecked, and visibility is ignored. Example: unchecked leaf A,
        /// checked leaf B, and parent P with unchecked leaf C give "A|C|"; nothing unchecked gives
        /// an empty string.
        /// </summary>
        private static StringBuilder BuildFiltersString(IEnumerable<SourceFilterViewModel> sourceCollection)
        {
            var filter = new StringBuilder();

            foreach (var sourceList in sourceCollection)
            {

                if (sourceList.SubSources.Count == 0)
                {
                    if (sourceList.Enabled == false)
                    {
                        filter.Append(sourceList.UniqueName);
                        filter.Append(SourceDelimeter);
                    }
                }
                
                if (sourceList.SubSources.Count > 0)
                {
                    filter.Append(BuildFiltersString(sourceList.SubSources));
                }
            }

            return filter;
        }

        private void SaveFiltersSynchronously()
        {
            try
            {
                // Runs only when the buffer reports its timer enabled. Stopping the timer first
                // keeps the buffered save from firing later on top of this one.
                if (!this.DoNotSaveFilters && this._bufferedSaveFilters.IsTimerEnabled())
                {
                    this._bufferedSaveFilters.StopTimer();

                    var settings = new Dictionary<string, string>();
                    if (Globals.OfficeAppInfo.Name == "Microsoft Excel")
                    {
                        settings[this.ExcelAppDocString] = BuildFiltersString(Sources).ToString();
                    }
                    else if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
                    {
                        settings[this.PPTAppDocString] = BuildFiltersString(Sources).ToString();
                    }
                    else if (Globals.OfficeAppInfo.Name == "Microsoft Word")
                    {
                        settings[this.WordAppDocString] = BuildFiltersString(Sources).ToString();
                    }

                    // Unlike SaveFilters(object, EventArgs), this service call runs on the calling
                    // thread, so disposal waits for it.
                    ServiceManager.SaveSettings(new SaveSettingsServiceArgs(settings));
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Initialising with an empty delegate lets OnFilterChanged invoke the event without a null
        /// check.
        /// </summary>
        public event EventHandler FilterChanged = delegate { };

        public SourceList SourceList
        {
            get
            {
                return _filters.SourceList;
            }
        }

        public void SetSources(SourceList sourceList)
        {
            // Replacing the source list rebuilds every source view model from scratch.
            this._filters.SourceList = sourceList;
            SetupSources();
        }

        /// <summary>
        /// Sets Visible to the test's result on every node at every depth. Children are tested on
        /// their own, even under a parent the test hides.
        /// </summary>
        public void UpdateSourceVisibility(ObservableCollection<SourceFilterViewModel> list, Func<SourceFilterViewModel, bool> test)
        {
            foreach (var sv in list)
            {
                sv.Visible = test(sv);
                if (sv.SubSources.Count > 0)
                {
                    this.UpdateSourceVisibility(sv.SubSources, test);
                }
            }
        }

        public void SetFqlSourceList()
        {
            // Shows only sources whose IsFql is true, then recomputes the aggregate flags and
            // refreshes checkbox states with handlers detached.
            this.UpdateSourceVisibility(this.Sources, (source) => source.IsFql);
            this.UpdateSourceStates();
            this.UpdateCheckboxStates();
        }

        public void SetScreeningSourceList()
        {
            // Same as SetFqlSourceList but keeps sources whose IsScreening is true.
            this.UpdateSourceVisibility(this.Sources, (source) => source.IsScreening);
            this.UpdateSourceStates();
            this.UpdateCheckboxStates();
        }

        private void SetupSources()
        {
            ClearSources();
            if (_filters.SourceList == null)
            {
                return;
            }
            // A pseudo entry named "SelectAllNone" with Enabled null is always first in Sources.
            // The bulk methods and AllChecked/NoneChecked recognise it by that name, and it gets
            // no handler here.
            var allNoneFilter = new SourceFilterViewModel(null);
            allNoneFilter.Name = "SelectAllNone";
            allNoneFilter.Enabled = null;
            Sources.Add(allNoneFilter);

            // Only top-level sources are wrapped here; the tree below them is reached through each
            // view model's SubSources.
            foreach (var source in _filters.SourceList.Sources)
            {
                var sourceVm = new SourceFilterViewModel(source);
                sourceVm.PropertyChanged += this.VmPropertyChanged;
                Sources.Add(sourceVm);
            }

            UpdateCheckboxStates();
        }

        private void ClearSources()
        {
            foreach (var vm in Sources)
            {
                // Handlers are removed before Dispose, so no event from a disposed view model
                // reaches this instance.
                vm.PropertyChanged -= this.VmPropertyChanged;
                vm.Dispose();
            }
            Sources.Clear();
        }

        /// <summary>
        /// Handler of property change events that are propogated up from within the source list.
        /// </summary>
        private void VmPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                // Only Enabled changes matter; Visible changes from the visibility methods pass
                // through here and are ignored.
                if (e.PropertyName == "Enabled")
                {
                    this.SaveFilters();
                    // Raising FilterChanged also runs UpdateSourceStates through the constructor's
                    // subscription.
                    OnFilterChanged();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }        
        }

        private void OnFilterChanged()
        {
            this.FilterChanged(this, EventArgs.Empty);
        }

        public List<string> LibraryList
        {
            get
            {
                // Concatenates the library lists of visible top-level sources in order. Hidden
                // sources contribute nothing, and duplicates are kept.
                var libraries = new List<string>();
                foreach (var source in Sources)
                {
                    if (source.Visible)
                    {
                        libraries.AddRange(source.LibraryList);
                    }
                }

                return libraries;
            }
        }

        public List<string> DisabledLibraryList
        {
            get
            {
                var libraries = new List<string>();
                foreach (var source in Sources)
                {
                    if (source.Visible)
                    {
                        libraries.AddRange(source.DisabledLibraryList);
                    }
                }
                return libraries;
                
            }
        }

        public bool AllChecked
        {
            get
            {
                foreach (var vm in Sources)
                {
                    // Enabled is nullable, so a visible real source with null Enabled also makes
                    // AllChecked false. With no visible real sources, both AllChecked and
                    // NoneChecked are true.
                    if (vm.Name != @"SelectAllNone" &&
                        vm.Visible &&
                        vm.Enabled != true)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        public bool NoneChecked
        {
            get
            {
                foreach (var vm in Sources)
                {
                    if (vm.Name != @"SelectAllNone" &&
                        vm.Visible &&
                        vm.Enabled != false)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        private bool _allSources;
        public bool AllSources
        {
            get
            {
                return _allSources;
            }
            set
            {
                // Raises PropertyChanged on every set, even when the value is unchanged; the same
                // holds for SomeSources and NoSources.
                _allSources = value;
                OnPropertyChanged("AllSources");
            }
        }

        private bool _someSources;
        public bool SomeSources
        {
            get
            {
                return _someSources;
            }
            set
            {
                _someSources = value;
                OnPropertyChanged("SomeSources");
            }
        }

        private bool _noSources;
        public bool NoSources
        {
            get
            {
                return _noSources;
            }
            set
            {
                _noSources = value;
                OnPropertyChanged("NoSources");
            }
        }


        /// <summary>
        /// Adapter with the EventHandler signature so UpdateSourceStates can subscribe to
        /// FilterChanged.
        /// </summary>
        private void UpdateSourceStates(object sender, EventArgs e)
        {
            UpdateSourceStates();
        }

        private void UpdateSourceStates()
        {
            try
            {
                AllSources = AllChecked;
                NoSources = NoneChecked;

                // Example: visible sources checked, unchecked and checked give AllSources false,
                // NoSources false and SomeSources true. With no visible sources, All and None are
                // both true and SomeSources is false.
                SomeSources = !AllSources && !NoSources;    
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void UpdateCheckboxStates()
        {
            // Three passes: detach the handler from every source, update all checkbox states, then
            // reattach. Enabled changes made during the update therefore trigger no save or
            // FilterChanged.
            foreach (var source in Sources)
            {
                source.PropertyChanged -= VmPropertyChanged;
            }
            foreach (var source in Sources)
            {
                source.UpdateCheckboxState();
            }
            foreach (var source in Sources)
            {
                source.PropertyChanged += VmPropertyChanged;
            }
        }
    }
}
