/*
 * Maintains the recently used charts list and marks which entry is the current chart. The list
 * model subscribes to the documents manager on the model side and requests "CurrentChart", then
 * "OpenedDocuments". Each OpenedDocuments payload rebuilds the list in reverse order and reuses
 * item view models whose DocumentInfo is the same instance. Each CurrentChart payload is stored
 * and pushed to every item. Each RecentlyUsedChartViewModel subscribes to its own DocumentInfo for
 * "FilePath" and "IsSaved", and opens its chart when the user selects it. Because an item's path
 * arrives asynchronously, the current chart is kept pending in the item until its path is known.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Application.Services;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    internal class RecentlyUsedChartsViewModel : BaseViewModel
    {
        #region Constructors

        public RecentlyUsedChartsViewModel(IServiceProvider services, ChartlistEngineProxy clEngine) : base(services)
        {
            _chartsMgr = clEngine.ChartsMgr;

            _recentlyUsedCharts = new ObservableCollection<RecentlyUsedChartViewModel>();

            _currentChartDocument = BindProperty<Model.Documents.ChartDocument>("ActiveChartDocument", clEngine);

            // Both handlers cast the payload directly, so a payload of another type throws
            // InvalidCastException.
            ModelPropertyChangedActions.Add("OpenedDocuments", obj => { RegenerateRecentList((System.Collections.Generic.IEnumerable<Model.Documents.DocumentInfo>)obj); });
            ModelPropertyChangedActions.Add("CurrentChart", obj => { ChangeSelectedChart((FilePathInfo)obj); });

            Coordinator.ScheduleOnModel(
            () =>
            {
                _chartsMgr.PropertyChangedWithData += ModelPropertyChanged;
                // "CurrentChart" is requested before "OpenedDocuments"; items created later still
                // receive the selection, because the list passes the current chart to each new item
                // and the item keeps it pending until its own path arrives.
                _chartsMgr.RequestForCopyOfData("CurrentChart");
                _chartsMgr.RequestForCopyOfData("OpenedDocuments");
            });
        }

        #endregion

        #region Private Members

        private readonly ChartDocumentsManager _chartsMgr;

        private BoundProperty<Model.Documents.ChartDocument> _currentChartDocument;

        /// <summary>
        /// Starts Empty so that items created before any "CurrentChart" reply receive an empty
        /// path, which selects nothing.
        /// </summary>
        private FilePathInfo _currentChart = FilePathInfo.Empty;

        #endregion

        #region Charts List

        private ObservableCollection<RecentlyUsedChartViewModel> _recentlyUsedCharts;
        public ObservableCollection<RecentlyUsedChartViewModel> RecentlyUsedCharts
        {
            get => _recentlyUsedCharts;
            set
            {
                _recentlyUsedCharts = value;
                OnPropertyChanged("RecentlyUsedCharts");
            }
        }

        /// <summary>
        /// The payload order is reversed: a payload of [A, B, C] yields the list C, B, A. Items are
        /// matched by reference through ModelIsSameAs. A reused item keeps its selection and label,
        /// while a new item receives the stored current chart. If a DocumentInfo appears twice, the
        /// same view model is added twice.
        /// </summary>
        protected void RegenerateRecentList(System.Collections.Generic.IEnumerable<Model.Documents.DocumentInfo> list)
        {
            var newRecentlyUsedCharts = new ObservableCollection<RecentlyUsedChartViewModel>();
            foreach(Model.Documents.DocumentInfo chart in list.Reverse())
            {
                RecentlyUsedChartViewModel vm = null;
                foreach(RecentlyUsedChartViewModel child in _recentlyUsedCharts)
                {
                    if(child.ModelIsSameAs(chart))
                    {
                        vm = child;
                        break;
                    }
                }
                if(vm == null)
                {
                    vm = new RecentlyUsedChartViewModel(Services, chart);
                    vm.SetSelectedChart(_currentChart);
                }
                newRecentlyUsedCharts.Add(vm);
            }
            // Replaces the whole collection through the setter, so the view gets one
            // RecentlyUsedCharts change notification instead of per-item collection events.
            RecentlyUsedCharts = newRecentlyUsedCharts;
        }

        protected void ChangeSelectedChart(FilePathInfo chart)
        {
            // The chart is stored so that items created by a later RegenerateRecentList can be
            // given the same selection.
            _currentChart = chart;
            foreach(RecentlyUsedChartViewModel vm in RecentlyUsedCharts)
            {
                vm.SetSelectedChart(chart);
            }
        }

        #endregion
        #region Disposing

        private bool _isDisposed;
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;

            if (disposing)
            {
                Coordinator.ScheduleOnModel(
                () =>
                {
                    _chartsMgr.PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
                
            _isDisposed = true;
        }

        #endregion
    }

    internal class RecentlyUsedChartViewModel : ListBoxItemViewModel
    {
        private readonly Model.Documents.DocumentInfo _chart;

        #region Lifetime

        /// <summary>
        /// Setting the value rebuilds Label from the current path name, with an asterisk prefix
        /// when unsaved: for a name of "chart1", false gives "*chart1". The label is rebuilt only
        /// here, so a later FilePath update does not refresh it until the next IsSaved value
        /// arrives.
        /// </summary>
        private bool _isSaved;
        public bool IsSaved
        {
            get => _isSaved; 
            set
            {
                _isSaved = value;
                string chartName = _chartPath.Name;
                Label = _isSaved ? chartName : "*" + chartName;
            }
        }

        internal RecentlyUsedChartViewModel(IServiceProvider services, Model.Documents.DocumentInfo chart)
            : base(services)
        {
            _chart = chart;
            ModelPropertyChangedActions.Add(
                "FilePath",
                o =>
                {
                    // A payload that is not a FilePathInfo is ignored, leaving the previous path
                    // in place.
                    if (!(o is FilePathInfo)) return;
                    _chartPath = (FilePathInfo)o;
                    OnPropertyChanged("FullPath");
                    // Applies a current chart that was held back because it arrived before this
                    // item knew its own path.
                    if(!FilePathInfo.IsPathEmpty(_currentChart)) SetSelectedChart(_currentChart);
                });
            ModelPropertyChangedActions.Add(
                "IsSaved",
                o =>
                {
                    if (!(o is bool)) return;
                    IsSaved = (bool)o;
                });

            // Opens the path given as the command parameter, not this item's own path.
            _openChartCommand = new GalaSoft.MvvmLight.Command.RelayCommand<FilePathInfo>((path) => 
               Services.GetService<IChartsServices>().OpenDocumentAsync(ChartDocumentFilePath.SinglePath(path), OpenDocumentOptions.None)
            );

            Coordinator.ScheduleOnModel(
            () =>
            {
                _chart.PropertyChangedWithData += ModelPropertyChanged;
                // These requests make the model send back the current values, which fill the path
                // and the saved marker through the handlers above.
                _chart.RequestForCopyOfData("FilePath");
                _chart.RequestForCopyOfData("IsSaved");
            });
        }

        /// <summary>
        /// Whether the given model is the DocumentInfo that is represented by this view model
        /// </summary>
        public override bool ModelIsSameAs(object model)
        {
            // Reference equality: a different DocumentInfo object describing the same file does
            // not match.
            return model == _chart;
        }
        #endregion
        #region Disposing

        private bool _isDisposed;
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;

            if (disposing)
            {
                // The base is disposed only on the disposing path.
                base.Dispose(disposing);
                Coordinator.ScheduleOnModel(
                () =>
                {
                    _chart.PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
                
            _isDisposed = true;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Full path to the chart file
        /// </summary>
        public string FullPath => _chartPath.GetDisplayString();
        private FilePathInfo _chartPath = FilePathInfo.Empty;

        /// <summary>
        /// Path to the current chart (from ICS model).
        /// </summary>
        private FilePathInfo _currentChart = FilePathInfo.Empty;

        /// <summary>
        /// A user selection opens this item's chart. The item is shown as selected immediately and
        /// switched back if the open reports false. Because the continuation runs only when the
        /// task completes without fault or cancellation, a failed or cancelled open leaves the item
        /// selected.
        /// </summary>
        public override bool IsSelected
        {
            get => _isSelected.Value;
            set
            {
                // Setting the same value again returns early, so re-selecting an already selected
                // item does not open the chart a second time.
                if (value == _isSelected.Value) return;

                if (value)
                {
                    _isSelected.Value = true; // optimistically asume this will select our chart

                    var openTask = Services.GetService<IChartsServices>().OpenDocumentAsync(ChartDocumentFilePath.SinglePath(_chartPath), OpenDocumentOptions.None);
                    Coordinator.ContinueOnUI(openTask, () => {
                        if (!openTask.Result)
                            _isSelected.Value = false;
                    }, TaskContinuationOptions.OnlyOnRanToCompletion);
                }
                else
                {
                    _isSelected.Value = false;
                }
            }
        }

        /// <summary>
        /// Set the selected chart if the path given matches that of this viewmodel
        /// </summary>
        /// <param name="chart">The selected chart</param>
        public void SetSelectedChart(FilePathInfo chart)
        {
            // While the path is unknown, the chart is stored and applied later by the FilePath
            // handler. Once the path is known, the comparison runs and the pending value is
            // cleared. Setting base.IsSelected bypasses the override above, so selection coming
            // from the model never triggers another open. For example, with path X and chart X the
            // item becomes selected, and with chart Y it becomes unselected.
            if (FilePathInfo.IsPathEmpty(_chartPath))
            {
                _currentChart = chart;
                return;
            }
            base.IsSelected = GuiPath.IsPathEquivalent(_chartPath, chart);
            _currentChart = FilePathInfo.Empty;
        }

        #endregion

        #region Command

        private readonly GalaSoft.MvvmLight.Command.RelayCommand<FilePathInfo> _openChartCommand;
        public System.Windows.Input.ICommand OpenChartCommand => _openChartCommand;

        #endregion
    }
}
