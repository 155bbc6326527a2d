namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Collections.Specialized;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using Core;
    using General;

    using General.Utilities;
    using LabelEditor;
    using Model;
    using Model.Logging;
    using Model.Property.Definition;
    using Model.Proxies;
    using PropertyLibrary;
    using Dialogs;

    /// <summary>
    /// View model for the advanced labels dialog
    /// </summary>
    internal class AdvancedLabelsDialogViewModel : BaseDialogViewModel
    {
        #region Member Fields

        private readonly ChartProxy _chartProx;
        private readonly IChartWrapper _fdsChartWrapper;

        private readonly ObservableProperty<FdsChartPropertyLibraryVM> _propLib;
        private readonly BoundCollectionProperty<PlotProxy> _plots;

        #endregion Member Fields

        #region Member Properties

        /// <summary>
        /// The collection of all plots and headers/footers
        /// </summary>
        public ObservableCollection<AdvancedLabelsDataStructureBase> LabelsStructures { get; set; }

        /// <summary>
        /// The property library
        /// </summary>
        public FdsChartPropertyLibraryVM PropertyLibrary
        {
            get
            {
                return _propLib.Value;
            }
        }
        #endregion

        #region Member Functions

        #region Instantiation

        /// <summary>
        /// Constructor for AdvancedLabelsDialogViewModel
        /// </summary>
        public AdvancedLabelsDialogViewModel(ChartProxy chartProx, FdsChartPropertyLibraryProxy propLibProx, IServiceProvider services) 
            : base(services)
        {
            if (chartProx == null)
            {
                throw new ArgumentNullException(nameof(chartProx));
            }

            if (services == null)
            {
                throw new ArgumentNullException(nameof(services));
            }

            // The chart wrapper is required for every read and write of label text, so
            // construction fails without it.
            _fdsChartWrapper = services.GetService<IChartWrapper>();
            if (_fdsChartWrapper == null)
            {
                throw new ArgumentException("fdsChartWrapper");
            }

            if (propLibProx == null)
            {
                throw new ArgumentNullException(nameof(propLibProx));
            }

            Title = "Advanced Labels";
            Height = 700;
            Width = 980;
            ApplyVisible = true;

            LabelsStructures = new ObservableCollection<AdvancedLabelsDataStructureBase>();
            _chartProx = chartProx;

            // Binding to the proxy's plot collection is what drives refresh when plots are added
            // or removed.
            _plots = BindCollection<PlotProxy>(ChartProxy.PlotProxiesPropertyName, _chartProx);
            
            _propLib = CreateProperty("PropertyLibrary", new FdsChartPropertyLibraryVM(propLibProx));
            // Library changes only rebuild the property list, not the plot labels.
            this.PropertyLibrary.ChildPropertyChanged.Add(this.OnPropertyLibraryAltered);

            _plots.CollectionChanged += this.OnPlotsCollectionChanged;

            // load when we have a hold of the proxy
            var proxInitialized = _chartProx.EnsureInitializedAsync();

            // Labels are loaded on the UI thread only after the chart proxy finishes initializing;
            // a faulted or cancelled initialization leaves the dialog empty.
            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(proxInitialized, this.OnChartProxyInitialized, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void OnChartProxyInitialized()
        {
            this.RefreshAllLabelsCollections();
        }

        /// <summary>
        /// Click event overload
        /// </summary>
        public override void OnApplyClick()
        {
            ApplyLabels();
        }

        /// <summary>
        /// Click event overload
        /// </summary>
        /// <returns>True if the ok click closes the parent visual down</returns>
        public override bool OnOkayClick()
        {
            ApplyLabels();
            return true;
        }

        private void OnPlotsCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Reset:
                case NotifyCollectionChangedAction.Add:
                case NotifyCollectionChangedAction.Remove:
                    // Any structural change reloads everything, since positions in
                    // LabelsStructures mirror the plot order.
                    this.RefreshAllLabelsCollections();
                    break;
                default:
                    // Move and Replace are not expected on the plot collection and fail loudly
                    // rather than leaving stale labels.
                    throw new NotSupportedException("Perfomed an unsupported operation on the plot collection in the AdvancedLabesDialogViewModel");
            }
        }

        /// <summary>
        /// The collection property does not have a "Remove me from the parent's collection" functionality.  Until
        /// we have a real reason to add that, we'll just *manually* remove our handlers for the collection changed event.
        /// </summary>
        public void UnhookEvents()
        {
            // Must be called by the owner, otherwise the proxy collection and library keep this
            // view model alive and keep calling into it.
            _plots.CollectionChanged -= this.OnPlotsCollectionChanged;
            if (PropertyLibrary != null)
            {
                PropertyLibrary.ChildPropertyChanged.Remove(this.OnPropertyLibraryAltered);
            }
        }
        #endregion

        #region Instance Functionality

        /// <summary>
        /// Will reload the labels/properties collections from the current chart state.
        /// The dialog view model listens to the changed event of the plot proxy collection in the charting platform,
        /// but must be notified in the case that the AL library changes (and invalidates the label data) or a property 
        /// is added/deleted from the property library
        /// </summary>
        private void RefreshAllLabelsCollections()
        {
            // Plot labels must be rebuilt first, because the chart properties are computed from
            // the current plot labels.
            ReloadCurrentPlotLables();
            ResetAllChartProperties();
        }

        /// <summary>
        /// Will reload the plot labels in the dialog model from the current charting platform state
        /// </summary>
        private void ReloadCurrentPlotLables()
        {
            /// Only three cases for collection changed here - all force re-initialization
            /// as the collection has a default onTick behavior of removing all dead
            /// plots.  Check our collection here to make sure it's in sync with the
            /// current states of the charting platform
            for (int i = LabelsStructures.Count - 1; i >= 0; --i)
            {
                // Walks backward so RemoveAt does not shift unvisited entries; the header/footer
                // and property entries are kept.
                if (this.LabelsStructures[i].IsPlotLabel)
                {
                    this.LabelsStructures.RemoveAt(i);
                }
            }
            LoadCurrentLabels();
        }

        private void OnPropertyLibraryAltered(object sender, EventArgs args)
        {
            this.ResetAllChartProperties();
        }

        private void ResetAllChartProperties()
        {
            if (_propLib.Value == null)
            {
                return;
            }

            // The chart properties entry is created once and later only refreshed in place.
            if (_allChartProperties != null)
            {
                _allChartProperties.RefreshPropertyList(_allChartLabels);
            }
            else
            {
                // Added after the plots, so it sits behind them in the collection.
                LabelsStructures.Add(new ChartProperties(this._allChartLabels, this._propLib.Value));
            }
        }

        private void LoadCurrentLabels()
        {
            int currentPlot = 0;

            // Every enum value is queried, so adding a position or location to the enums extends
            // the load and apply loops automatically.
            Array labelPositions = Enum.GetValues(typeof(LabelPosition));
            Array labelLocations = Enum.GetValues(typeof(LabelLocation));

            // Only load the "modifiable" plots - exclude built in plots - named "IIC"
            foreach (PlotProxy plot in _chartProx.PlotProxies.Where(p => p.CanBeModifiedByUser))
            {
                // The running index counts only user-modifiable plots, so it also serves as the
                // insert position, keeping plots first and in chart order.
                var plotDataStruct = new PlotLabels(currentPlot, plot, this.Services);

                LabelsStructures.Insert(currentPlot, plotDataStruct);

                foreach (LabelLocation location in labelLocations)
                {
                    // A plot may not support every location; unsupported ones return null and are
                    // skipped.
                    if (plotDataStruct[location] != null)
                    {
                        // Get current value of the active state
                        plotDataStruct[location].IsActive = _fdsChartWrapper.GetLabelLocationVisible(plot.PlotName, location);

                        // Get all of the current text values
                        foreach (LabelPosition pos in labelPositions)
                        {
                            plotDataStruct[location][pos] = _fdsChartWrapper.GetLabelAt(
                                plotDataStruct.PlotName,
                                location,
                                pos);
                        }
                    }
                }

                ++currentPlot;
            }

            var headerFooter = new ChartHeadersFooters();
            // Inserted right after the last plot. Example: with two modifiable plots it lands at
            // index 2.
            LabelsStructures.Insert(currentPlot, headerFooter);

            // Get current active state of header settings
            headerFooter.Header.IsActive = _fdsChartWrapper.GetLabelLocationVisible(string.Empty, LabelLocation.Header);
            headerFooter.Footer.IsActive = _fdsChartWrapper.GetLabelLocationVisible(string.Empty, LabelLocation.Footer);

            // Get current header and footer states
            foreach (LabelPosition pos in labelPositions)
            {
                headerFooter.Header[pos] = _fdsChartWrapper.GetLabelAt(string.Empty, LabelLocation.Header, pos);
                headerFooter.Footer[pos] = _fdsChartWrapper.GetLabelAt(string.Empty, LabelLocation.Footer, pos);
            }
        }

        /// <summary>
        /// Returns null before the first load has run.
        /// </summary>
        internal ChartHeadersFooters _headerAndFooter { get { return LabelsStructures.OfType<ChartHeadersFooters>().FirstOrDefault(); } }

        internal IEnumerable<PlotLabels> _labelsByPlot
        {
            get
            {
                // Equivalent to OfType<PlotLabels>; yields nothing until labels are loaded.
                return LabelsStructures.Where(dataStruct => dataStruct is PlotLabels).Select(dataStruct => dataStruct as PlotLabels);
            }
        }

        internal IEnumerable<ChartLabel> _allChartLabels
        {
            get
            {
                IEnumerable<ChartLabel> labels = new List<ChartLabel>();
                // Header and footer labels are only included if their structure reports
                // IsPlotLabel.
                foreach (AdvancedLabelsDataStructureBase baseclass in LabelsStructures.Where(dataStruct => dataStruct.IsPlotLabel))
                {
                    // Union drops duplicate labels, so a label shared by two structures is applied
                    // once.
                    labels = labels.Union(baseclass.ChartLabels);
                }
                return labels;
            }
        }

        internal ChartProperties _allChartProperties
        {
            get
            {
                return LabelsStructures.FirstOrDefault(labelStruct => labelStruct is ChartProperties) as ChartProperties;
            }
        }

        #endregion // Instance Functionality

        #region Commands

        /// <summary>
        /// Handler for the delete command - will delete a property
        /// </summary>
        /// <param name="sender">Not used</param>
        /// <param name="args">Args must contain an FdsChartPropertyVM as the parameter to delete</param>
        public void HandleDeleteProperty(object sender, ExecutedRoutedEventArgs args)
        {
            var toDelete = args.Parameter as FdsChartPropertyVM;
            if (toDelete != null)
            {
                // Deletion is persisted immediately, independent of Apply or OK.
                this.PropertyLibrary.RemoveUserProperty(toDelete.Name);
                this.PropertyLibrary.SaveUserProperties();
            }
        }

        /// <summary>
        /// Apply property creation/editing takes place here
        /// </summary>
        /// <param name="labelEditorVM">The label editor view model</param>
        /// <param name="save">Whether or not to save the current user FDS charts property library</param>
        public void OnLabelEditorApply(LabelEditorViewModel labelEditorVM, bool save)
        {
            // creating a new one
            if (null == labelEditorVM.PropertyEditing)
            {
                FdsChartPropertyDefinition theProp;
                // Only the custom-ID type carries the editor's current custom ID; all other types
                // get an empty one.
                if (labelEditorVM.IdType != FdsChartPropertyIdType.CustomId)
                {
                    theProp = FdsChartPropertyDefinition.CreateVersion1FdsChartPropertyDefinition(
                        labelEditorVM.Name,
                        labelEditorVM.Formula,
                        labelEditorVM.IdType,
                        FdsChartPropertyResultType.Decimal,
                        string.Empty);
                }
                else
                {
                    theProp = FdsChartPropertyDefinition.CreateVersion1FdsChartPropertyDefinition(
                        labelEditorVM.Name,
                        labelEditorVM.Formula,
                        labelEditorVM.IdType,
                        FdsChartPropertyResultType.Decimal,
                        labelEditorVM.CustomIds.Current);
                }

                this.PropertyLibrary.AddUserProperty(theProp);
            }
            else
            {
                // Editing mutates the existing property in place, then asks the chart proxy to
                // update so charts using it re-render.
                labelEditorVM.PropertyEditing.Name = labelEditorVM.Name;
                labelEditorVM.PropertyEditing.Formula = labelEditorVM.Formula;
                labelEditorVM.PropertyEditing.IDType = labelEditorVM.IdType;
                labelEditorVM.PropertyEditing.CustomId = labelEditorVM.CustomIds.Current;
                _chartProx.UpdateAsync();
            }

            if (save)
            {
                // Usage is logged only on saving edits; the payload is built lazily by the
                // delegate.
                LogUsageUtilities.TryLogAsJsonValue(
                    LoggingConstants.UsageLogging,
                    "AddEditLabel",
                    () => new
                    {
                        Name = labelEditorVM.Name,
                        Formula = labelEditorVM.Formula,
                        IdType = labelEditorVM.IdType.ToString(),
                        CustomId = labelEditorVM.CustomIds.Current,
                        Document = _chartProx.DocumentInfo.GuiFilePathInfo.ToString(),
                        ChartType = _chartProx.ChartTypeBehaviorKey
                    });
                
                // Saving happens after logging, so both creations and edits reach the user library
                // on disk.
                this.PropertyLibrary.SaveUserProperties();
            }
        }

        /// <summary>
        /// Returns a label editor view model to edit the property 
        /// </summary>
        /// <param name="propToEdit">All BelreVo and user properties to edit. null/empty will invoke creation of a new label</param>
        /// <param name="canRename">Whether or not the advanced labels dialog allows the name of the property to be changed.  Currently set to false for BelreVo properties</param>
        /// <returns>A LabelEditorViewModel for the property</returns>
        public LabelEditorViewModel GetLabelEditorVM(FdsChartPropertyVM propToEdit, bool canRename = true)
        {
            // The editor receives every property in the library, including non-user ones.
            return new LabelEditorViewModel(propToEdit, canRename, _chartProx, this.PropertyLibrary.GetAllProperties(), this.Services);
        }

        /// <summary>
        /// Apply all labels changes 
        /// </summary>
        public void ApplyLabels()
        {
            // All label writes between Begin and End are captured in one checkpoint, so the proxy
            // applies them as a single change set.
            var chkResult = _fdsChartWrapper.BeginGetCheckpoint();

            var labelPositions = Enum.GetValues(typeof(LabelPosition));

            // Send current labels to back end
            foreach (var label in this._allChartLabels)
            {
                _fdsChartWrapper.SetLabelLocationVisible(label.PlotName, label.Location, label.IsActive);
                foreach (LabelPosition pos in labelPositions)
                {
                    _fdsChartWrapper.SetLabelAt(label.PlotName, label.Location, pos, label[pos]);
                }
            }

            foreach (var baseClass in this._labelsByPlot)
            {
                baseClass.ApplyTitleColors();    
            }

            // Must close the checkpoint before reading its XML, or the parser sees an incomplete
            // state.
            _fdsChartWrapper.EndGetCheckpoint(chkResult);
            var chkParser = new ChartStateCheckpointParser(chkResult.CheckpointXML);

            var operation = _chartProx.ApplyChangesFromCheckPointAsync(chkParser, true);
            this.Services.GetService<ICoordinator>().ContinueOnUI(
                operation,
                () =>
                {
                    // After the chart state is applied, each property's deletable flag is
                    // recomputed against labels that may now reference it.
                    this.ResetAllChartProperties();
                    // Assumes the chart properties entry exists, which only holds once a load has
                    // run.
                    foreach (FdsChartPropertyVM prop in _allChartProperties.CurrentProperties)
                    {
                        prop.RefreshCanDelete();
                    }
                },
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        #endregion Commands

        #endregion // Member Functions
    }
}
