using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Service;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    /// <summary>
    /// The viewmodel that manages the connection between the views an the model representation of the data.
    /// </summary>
    internal class AnnotationLibraryViewModel : ViewModelBase, ITabViewModel, IEditableObject
    {

        //MODEL//

        private AnnotationsLibrary _annotationLibrary;

        /// <summary>This variable stores the information retrieved from the annotation source.</summary>
        private readonly IDictionary<int, ImageSource> _images;

        /// <summary>
        /// This variable stores the sizelist which will be formatted to be shown
        /// in the DropDownItem in which the input size will be selected.
        /// </summary>
        private static string[] _sizelist = new string[]
        {
            "smallest",
            "smaller",
            "small",
            "medium",
            "large",
            "larger",
            "largest",
        };
        /// <summary>
        /// Exposed as IEnumerable so the view cannot modify the shared static array, which every
        /// instance of this viewmodel reads.
        /// </summary>
        public IEnumerable<String> SizeList { get { return _sizelist; } }

        /// <summary>
        /// This variable stores the filterTypes which will be formatted to be shown
        /// in the filter Textboxes.
        /// </summary>
        private static string[] _filterTypes = new String[] {
            "is not",
            "is",
            "greater than",
            "less than",
            "greater than or equal",
            "less than or equal",
            "contains",
            "does not contain",
            "starts with",
            "ends with",
        };
        public IEnumerable<String> FilterTypesProp { get { return _filterTypes; } }

        //VIEWMODEL//

        #region Links to the View

        public IEnumerable<KeyValuePair<int, ImageSource>> MarkerList
        {
            get { return _images; }
        }

        private ObservableCollection<SelectedAnnotationViewModel> _selectedAnnotations = new ObservableCollection<SelectedAnnotationViewModel>();

        public ObservableCollection<SelectedAnnotationViewModel> SelectedAnnotationsProp
        {
            get { return _selectedAnnotations; }
        }

        /// <summary>
        /// A new collection is built from the library on every get, so each binding read returns a
        /// fresh copy and changes to it are never kept.
        /// </summary>
        public ObservableCollection<System.Windows.Media.Color> ChartColors
        {
            get
            {
                ObservableCollection<System.Windows.Media.Color> colors = new ObservableCollection<System.Windows.Media.Color>();
                _annotationLibrary.GetChartColors().ForEach((a) => { colors.Add(a); });
                return colors;
            }
        }
        private ObservableCollection<SeriesProxyWrapper> _availableSeries = new ObservableCollection<SeriesProxyWrapper>();
        public ObservableCollection<SeriesProxyWrapper> AvailableSeries { get { return _availableSeries; } }

        private const string SelectedSeriesPropertyName = nameof(SelectedSeries);
        private ObservableProperty<SeriesProxyWrapper> _selectedSeries;
        public SeriesProxyWrapper SelectedSeries
        {
            get
            {
                return _selectedSeries.Value;
            }
            // A null assignment is ignored, so a view that clears its selection while its items
            // are being rebuilt leaves the last series selected.
            set
            {
                if (value != null)
                    _selectedSeries.Value = value;
            }
        }

        /// <summary>
        /// Series without a ticker show only their description. Otherwise the company name from the
        /// metadata cache is placed in front, for example "Name - Close".
        /// </summary>
        private static string GetDisplayStringForSeries(SeriesProxy proxy, TickerMetadataCache cache)
        {
            if (string.IsNullOrEmpty(proxy.Ticker))
                return proxy.Description;
            else
                return string.Format("{0} - {1}", cache.GetMetadata(proxy.Ticker).CompanyName, proxy.Description);
        }

        private SelectedAnnotationViewModel _annotationVM;
        public SelectedAnnotationViewModel AnnotationVM
        {
            get
            {
                return _annotationVM;
            }
            set
            {
                _annotationVM = value;
                OnPropertyChanged(nameof(AnnotationVM));
            }
        }
        public IDictionary<int, string> LabelString { get { return Services.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToFriendly; } }
        public IDictionary<int, string> CodeString { get { return Services.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName; } }

        /// <summary>
        /// This is the class which holds the dictionary of comma-delimited
        /// paths to annotations.  Converting from paths to annotation to uniquely
        /// identifying each annotation is done here.
        /// </summary>
        public CompositeCollection PathToAnnotation
        {
            get
            {
                // A new tree is built from the path dictionary on every read, so changes to the
                // paths show up the next time the view binds.
                return new PathToAnnotationVM("Annotation", Services.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToPath, Services).Children;
            }
        }

        private SelectedAnnotationViewModel _editannotVM;
        private List<KeyValuePair<String, SelectedAnnotationViewModel>> _addedAnnotations;
        private List<KeyValuePair<String, SelectedAnnotationViewModel>> _removedAnnotations;

        // Added for editing
        private int _editingindex = -1;
        /// <summary>
        /// Set by EditSelectedAnnotation when the label it selects in the annotation dropdown is
        /// not the one already selected, so that the selection change this causes is skipped once
        /// by AvailableAnnotationsSelectionChange. That avoids a second prompt and a reset of the
        /// annotation being edited.
        /// </summary>
        private bool _edithack;
        /// <summary>
        /// The value last selected in the annotation dropdown.
        /// </summary>
        private object _selectedLabel;
        private bool _fetching;

        public bool Fetching
        { 
            get
            {
                return _fetching;
            } 
        }

        public bool Editing
        {
            get
            {
                return _editingindex != -1;
            }
        }

        private readonly ChartProxy _chartProxy;



        #endregion // Links to the View

        /// <summary>
        /// The constructor of this viewmodel which is invoked from the dialog that opens the custom annotation manager.
        /// This constructor initializes all of the variables and creates the calling service object with the source.
        /// </summary>
        public AnnotationLibraryViewModel(AnnotationsLibrary al, ChartProxy chartProxy, IServiceProvider serviceProvider) : base(serviceProvider)
        {
            _annotationLibrary = al;
            _chartProxy = chartProxy;
            _addedAnnotations = new List<KeyValuePair<String, SelectedAnnotationViewModel>>();
            _removedAnnotations = new List<KeyValuePair<String, SelectedAnnotationViewModel>>();
            _images = AnnotationMarkerImageService.GetImages(serviceProvider.GetServiceOrThrow<ICoordinator>(), serviceProvider.GetServiceOrThrow<IClientMachineSettings>());
            _selectedSeries = CreateProperty<SeriesProxyWrapper>(SelectedSeriesPropertyName);
            // Only series whose menu info supports annotation are listed. The metadata fetch is
            // queued first so the cache can be filling while the wrappers are built.
            var allSeries = _chartProxy.PlotProxies.SelectMany(p => p.Series).Where(s => s.SeriesMenuInfo.SupportsAnnotation).ToList();
            var tickerCache = Services.GetServiceOrThrow<TickerMetadataCache>();
            tickerCache.QueueTickerMetadataFetchJobs(allSeries.Where(s => !string.IsNullOrEmpty(s.Ticker)).Select(s => s.Ticker));

            // Display strings may wait on the ticker cache, so the wrappers are built on a pool
            // thread. They are added to the bound collection only inside the UI continuation.
            var seriesCreationTask = System.Threading.Tasks.Task.Factory.StartNew(() => allSeries
                .Select(s => new SeriesProxyWrapper(s, GetDisplayStringForSeries(s, tickerCache))).ToList(),
                CancellationToken.None, System.Threading.Tasks.TaskCreationOptions.None, System.Threading.Tasks.TaskScheduler.Default);

            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(seriesCreationTask,
                seriesProxyWrappers =>
                {
                    foreach (var wrapper in seriesProxyWrappers)
                        _availableSeries.Add(wrapper);

                    // The first series is selected only after the list is filled. If no series
                    // supports annotation, SelectedSeries stays null and the add, edit and remove
                    // methods return early.
                    SelectedSeries = AvailableSeries.FirstOrDefault();
                    if (SelectedSeries != null)
                        ResetSelectedAnnotations(SelectedSeries.Series);
                },
                System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            // Runs at once, before the series task finishes, so AnnotationVM is never null when
            // the view first binds or checkEditing reads its filters.
            LoadDefaultAnnotation(0);
        }

        /// <summary>
        /// Returns false when the user declines to drop unsaved work, so the caller can put back
        /// the old selection. SelectedSeries changes only after that series' annotations have
        /// loaded.
        /// </summary>
        public bool SeriesSelectionChanged(SeriesProxyWrapper wrappedSeries)
        {
            bool revert = checkEditing(false);
            if (revert)
            {
                var coordinator = Services.GetServiceOrThrow<ICoordinator>();
                var resetAnnotationTask = ResetSelectedAnnotations(wrappedSeries.Series);
                coordinator.ContinueOnUI(resetAnnotationTask, () => { SelectedSeries = wrappedSeries; }, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            }
            return revert;
        }

        private System.Threading.Tasks.Task ResetSelectedAnnotations(SeriesProxy series)
        {
            var coordinator = Services.GetServiceOrThrow<ICoordinator>();
            var selectedAnnotationsTask = _chartProxy.GetSelectedAnnotationsAsync(series.Name);
            return coordinator.ContinueOnUI(selectedAnnotationsTask,
                selectedAnnotations =>
                {
                    // The list is cleared inside the continuation rather than earlier, so if
                    // loading fails the previous series' annotations stay shown.
                    _selectedAnnotations.Clear();
                    foreach (var ann in selectedAnnotations)
                        _selectedAnnotations.Add(new SelectedAnnotationViewModel(ann, Services));
                },
                System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public void AvailableAnnotationsSelectionChange(Object sv)
        {
            // The confirmation is asked before the label lookup. First throws if the string is not
            // a value in LabelString.
            if (!_edithack && checkEditing(false) && sv is string)
            {
                LoadDefaultAnnotation(LabelString.Where(a => a.Value.Equals(sv as String)).First().Key);
                SelectOFDB(sv);
            }

            _edithack = false;
            _selectedLabel = sv;
        }

        public void SelectOFDB(Object sv)
        {
            Services.GetService<ICoordinator>().ScheduleOnUI(() =>
            {
                List<String> args = new List<String>();

                String file = "";
                // The type is looked up again from the label, since this runs later on the UI
                // queue.
                int type = LabelString.Where(a => a.Value.Equals(sv as String)).First().Key;

                

                if (Services.GetService<IStaticResourceManager>().AnnotationList.IsAnnotationOFDB(type))
                {
                    var response = Services.GetService<IDialogServices>().LaunchOpenDialog(FileType.OFDB);
                    // An aborted dialog leaves file empty, and then nothing below runs, so the
                    // annotation keeps its defaults.
                    if (response.Status != IcsServiceStatus.Cancel)
                    {
                        file = response.FilePath.ToStringWithSignature();
                    }
                }

                if (!string.IsNullOrEmpty(file))
                {
                    args.Add(file);

                    // Update the xml with the selected file
                    Services.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.updateAnnotation(type, file, "");

                    // Update the filter information that needs to be combed for the relevant metadata
                    AnnotationVM.TypeFilter = Services.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.toFilter[type].ToList();

                    // Now update the prime information
                    AnnotationVM.Checkboxes = Services.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.getCheckboxes[type].Select(a => new Model.CheckBox(a, true)).ToList();

                    // A copy is loaded so that later edits in the editor do not change an instance
                    // already held elsewhere. Arguments are set on the copy, because AnnotationVM
                    // now refers to it.
                    LoadAnnotation(new SelectedAnnotationViewModel(AnnotationVM, Services));

                    AnnotationVM.Arguments = args;
                }
            }, System.Threading.Tasks.TaskCreationOptions.None);
        }
         
            /// <summary>
            /// This is the synchronous method that is invoked when the user moves the drop down selector for the
            /// list of available annotations at the top of the dialog.  
            /// </summary>
            public void LoadDefaultAnnotation(Int32 index)
            {
                AnnotationVM = new SelectedAnnotationViewModel(GetDefaults(index), Services);
            }

            /// <summary>
            /// This is the synchronous method that is invoked when the user moves the drop down selector for the
            /// list of available annotations at the top of the dialog.  
            /// </summary>
            public void LoadDefaultOFDBAnnotation(Int32 index, bool resetOFDB)
            {
                AnnotationVM = new SelectedAnnotationViewModel(GetDefaults(index, resetOFDB), Services);
            }

            /// <summary>
            /// This function is meant to be used when a user is editting an annotation.  When the user selects a specific annotation to edit,
            /// the sva information is displayed in the editor.
            /// </summary>
            public void LoadAnnotation(SelectedAnnotationViewModel savm)
            {
                Contract.Assert(savm != null);
                AnnotationVM = savm;
            }

            /// <summary>
            /// This function is invoked when the ADD FILTER button is clicked.
            /// </summary>
            public void AddFilter(FilterInfo fi, String typefilter, object value)
            {
                AnnotationVM.Filters.Add(new Filter(fi, typefilter, value));
            }


            /// <summary>
            /// This function is invoked when the user is deleting a currently set attribute for the XML being edited.
            /// </summary>
            public void RemoveFilter(Filter filt)
            {
                if (filt == null)
                {
                    // The message string is passed as the parameter name, because the
                    // single-argument constructor takes paramName.
                    throw new ArgumentNullException("We should not be trying to remove a null filter");
                }

                AnnotationVM.Filters.Remove(filt);
                AnnotationVM.Filter = string.Empty;
            }

            /// <summary>
            /// Calling this function will clear all of the filters stored in the currently selected annotation.
            /// </summary>
            public void ClearAllFilters()
            {
                AnnotationVM.Filters.Clear();
            }

            /// <summary>
            /// This function is invoked when the user wishes to save the currently selected annotation.
            /// The annotation version to be saved comes from AnnotationVM.
            /// </summary>
            public void AddSelectedAnnotation()
            {
                if (SelectedSeries == null)
                    return;

                // The flag is cleared before the instance is stored or copied, so neither the list
                // entry nor the new editor copy shows as being edited.
                AnnotationVM.Editing = false;

                if (Editing)
                {
                    // The edited item moves to the end of the list instead of staying where it
                    // was. The chart change is recorded as a removal of the pre-edit clone and an
                    // add of the new version, so Cancel can reverse both.
                    _selectedAnnotations.RemoveAt(_editingindex);
                    _selectedAnnotations.Add(AnnotationVM);

                    RemoveAnnotation(_editannotVM, SelectedSeries.Series.Name);
                    AddAnnotation(AnnotationVM, SelectedSeries.Series.Name);
                }
                else if (!_selectedAnnotations.Contains(AnnotationVM))
                {
                    _selectedAnnotations.Add(AnnotationVM);

                    AddAnnotation(AnnotationVM, SelectedSeries.Series.Name);
                }
                else
                {
                    MessageBox.Show("You already have this annotation selected.");
                }

                _fetching = false;
                // The editor gets a copy so the next changes do not alter the instance that was
                // just added to the list.
                LoadAnnotation(new SelectedAnnotationViewModel(AnnotationVM, Services));
                _editingindex = -1;
                _editannotVM = null;
                OnPropertyChanged(nameof(Editing));
            }

            /// <summary>
            /// Removes an annotation selected in the bottom ListBox
            /// </summary>
            public void RemoveSelectedAnnotation(SelectedAnnotationViewModel annot)
            {
                if (SelectedSeries == null)
                    return;

                if (annot == null)
                {
                    throw new ArgumentNullException("We should not be removing a null annotation.");
                }

                // Any item except the one being edited is removed with no prompt. Removing the one
                // being edited first resets the editor and leaves edit mode.
                if (!Editing || !annot.Equals(_selectedAnnotations[_editingindex]))
                {
                    int removedindex = _selectedAnnotations.IndexOf(annot);
                    RemoveAnnotation(annot, SelectedSeries.Series.Name);
                    _selectedAnnotations.Remove(annot);
                    if (Editing && removedindex != -1 && removedindex < _editingindex)
                        _editingindex--;
                }
                else if (System.Windows.MessageBox.Show("Are you sure that you want to delete the annotation you are editing?", "", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                {
                    LoadDefaultAnnotation(AnnotationVM.AnnotID);
                    _editingindex = -1;
                    _editannotVM = null;
                    OnPropertyChanged(nameof(Editing));
                    RemoveAnnotation(annot, SelectedSeries.Series.Name);
                    _selectedAnnotations.Remove(annot);
                }
            }

            public void EditSelectedAnnotation(SelectedAnnotationViewModel annot)
            {
                if (SelectedSeries == null)
                    return;

                if (annot == null)
                {
                    throw new ArgumentNullException("We should not be editting a null annotation.");
                }

                if (checkEditing(false))
                {
                    _edithack = !Equals(_selectedLabel, LabelString[annot.AnnotID]);

                    // IndexOf gives -1 if annot is not in the list, and the indexer below would
                    // then throw.
                    _editingindex = _selectedAnnotations.IndexOf(annot);
                    // A deep clone of the state before editing is kept so AddSelectedAnnotation
                    // can remove that exact version from the chart.
                    _editannotVM = new SelectedAnnotationViewModel(annot.selectedAnnotation.DeepClone<SelectedAnnotation>(), Services);
                    OnPropertyChanged(nameof(Editing));
                    _selectedAnnotations[_editingindex].Editing = true;

                    AnnotationVM = new SelectedAnnotationViewModel(annot.selectedAnnotation.DeepClone<SelectedAnnotation>(), Services);
                }
            }

            /// <summary>
            /// When the user presses cancel, we want to undo all of the changes that occurred
            /// while the dialog was opened.  To do this, we unadd the annotations we added, and
            /// readd the annotations we removed.
            /// </summary>
            private void Cancel()
            {
                // Passing true skips the prompt and only leaves edit mode. Adds are undone before
                // removals are restored, using the logged series names.
                checkEditing(true);
                _addedAnnotations.ForEach((a) => { _chartProxy.RemoveAnnotationAsync(a.Value.selectedAnnotation, a.Key); });
                _removedAnnotations.ForEach((a) => { _chartProxy.AddAnnotationAsync(a.Value.selectedAnnotation, a.Key); });
            }

            /// <summary>
            /// This function is called when the ok button on the dialog box is clicked.
            /// </summary>
            private void OK()
            {
                if (Editing)
                {
                    if (System.Windows.MessageBox.Show("Save current annotation before leaving dialog?", "", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                    {
                        AddSelectedAnnotation();
                    }
                    else
                    {
                        _selectedAnnotations[_editingindex].Editing = false;
                        _editingindex = -1;
                        _editannotVM = null;
                        OnPropertyChanged(nameof(Editing));
                    }
                }
                else if (AnnotationVM.Filters.Count != 0 &&
                    MessageBox.Show("Add current annotation before leaving dialog?", "", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                    AddSelectedAnnotation();
            }

            /// <summary>
            /// This function checks whether we are editing an annotation and asks the user if they
            /// intend to continue there is any opportunity for losing data
            /// </summary>
            private bool checkEditing(bool canceling)
            {
                // The prompt appears only when there is something to lose: filters set or an edit
                // open. When canceling, the edit state is always dropped.
                if (!canceling && 
                    (AnnotationVM.Filters.Count != 0 || _editingindex != -1) &&
                    System.Windows.MessageBox.Show("Are you sure that you want to leave this annotation without saving?", "", MessageBoxButton.YesNo) == MessageBoxResult.No)
                    return false;

                if (_editingindex != -1)
                {
                    _selectedAnnotations[_editingindex].Editing = false;
                    _editingindex = -1;
                    _editannotVM = null;
                    OnPropertyChanged(nameof(Editing));
                }

                return true;
            }

            /// <summary>
            /// This function adds an annotation and tries to keep track of the changes made.  By keeping track of the changes
            /// we are able to undo any additions if we need to revert.
            /// </summary>
            private void AddAnnotation(SelectedAnnotationViewModel sa, String series)
            {
                _chartProxy.AddAnnotationAsync(sa.selectedAnnotation, series);
                // The series name is logged with the annotation so that Cancel can reverse the add
                // on the same series.
                _addedAnnotations.Add(new KeyValuePair<String, SelectedAnnotationViewModel>(series, sa));
            }

            /// <summary>
            /// This function removes an annotation and keeps track of the changes that we are making as well.  By doing so, we
            /// are able to undo the removal in case the user cancels the dialog.
            /// </summary>
            private void RemoveAnnotation(SelectedAnnotationViewModel sa, String series)
            {
                _chartProxy.RemoveAnnotationAsync(sa.selectedAnnotation, series);

                var temp = new KeyValuePair<String, SelectedAnnotationViewModel>(series, sa);
                // An annotation added and removed in the same session cancels out, so Cancel will
                // neither remove nor restore it. Matching relies on the viewmodel's Equals.
                if (_addedAnnotations.Contains(temp))
                {
                    _addedAnnotations.Remove(temp);
                }
                else
                {
                    _removedAnnotations.Add(temp);
                }
            }

            public IEnumerable<KeyValuePair<String, object>> GetPossibleFilters(FilterInfo fi)
            {
                return _annotationLibrary.GetPossibleFilters(SelectedSeries.Series, AnnotationVM.AnnotID, fi, AnnotationVM.Arguments);
            }

            private SelectedAnnotation GetDefaults(Int32 annotation)
            {
                return _annotationLibrary.GetDefaults(annotation);
            }

            private SelectedAnnotation GetDefaults(Int32 annotation, Boolean resetOFDB)
            {
                return _annotationLibrary.GetDefaults(annotation, resetOFDB);
            }

            #region IEditableObject Implementation
            public void BeginEdit()
            {
                // Do nothing
            }

            public void EndEdit()
            {
                OK();
            }

            public void CancelEdit()
            {
                Cancel();
            }

            public string Name
            {
                get { return ChartOptionsDialogResources.Annotations; }
            }
            #endregion
        }
}
