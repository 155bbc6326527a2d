using System;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;


namespace BelreVo.Platform.Application.ICS.Application.Panes.Projects
{
    #region Chart

    /// <summary>
    /// Basic methods of a chartlist tree chart.
    /// </summary>
    internal abstract class ChartlistTreeChartBaseViewModel : ChartlistTreeBaseViewModel
    {
        #region Member Variables

        /// <summary>
        /// The path of the chart this tree item represents.  
        /// It is not saved in the Model object as view state, because the containing directory may be expanded after we know it.
        /// </summary>
        protected FilePathInfo _chartPath = FilePathInfo.Empty;

        /// <summary>
        /// If this string is not empty, it is the path of the unsaved chart we need to expand the tree to show.
        /// </summary>
        protected FilePathInfo _currentChart = FilePathInfo.Empty;

        #endregion //Member Variables

        #region Constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="services">Service provider for services this view model uses.</param>
        /// <param name="parentVM">The parent view model.</param>
        internal ChartlistTreeChartBaseViewModel(IServiceProvider services, TreeViewItemViewModel parentVM)
            : base(services, parentVM, false)
        {

        }

        #endregion //Constructor

        #region Properties

        /// <summary>
        /// Gets the full path of the chart filename, if it is known.
        /// </summary>
        public string FullPath => _chartPath.GetDisplayString();

        /// <summary>
        /// Gets or sets whether the chart is selected; selecting it expands the parent.
        /// </summary>
        public override bool IsSelected
        {
            // The getter returns _isSelected.Value, the stored selection state.
            get { return _isSelected.Value; }
            set
            {
                // Selecting a chart expands its parent so that the chart is visible in the tree.
                if (value && Parent != null)
                {
                    Parent.IsExpanded = true;
                }
                _isSelected.Value = value;
            }
        }

        #endregion //Properties

        #region Methods

        /// <summary>
        /// Open the chart in the current TDI tab.
        /// </summary>
        public void OpenChartAsync()
        {
            OpenChartImplAsync(false);
        }

        /// <summary>
        /// Open the chart in a new TDI tab.
        /// </summary>
        public void OpenChartInNewTabAsync()
        {
            OpenChartImplAsync(true);
        }

        /// <summary>
        /// Common code to open a chart in the current TDI tab, or in a new TDI tab.
        /// </summary>
        private void OpenChartImplAsync (bool newTab)
        {
            var chartService = Services.GetServiceOrThrow<IChartsServices>();

            // The item is selected before the open starts, so the tree reflects the open right
            // away.
            IsSelected = true;

            OpenDocumentOptions flags = newTab ? OpenDocumentOptions.NewTab : OpenDocumentOptions.None;
            // _chartPath may still be empty if the model has not yet sent the path.
            Task<bool> task = chartService.OpenDocumentAsync(ChartDocumentFilePath.SinglePath(_chartPath), flags, false);

            // A task that completes and returns false deselects the item again. A faulted or
            // cancelled task leaves the item selected, because of OnlyOnRanToCompletion.
            Coordinator.ContinueOnUI(task, success =>
            {
                if (!success)
                {
                    IsSelected = false;
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);

        }

        /// <summary>
        /// Expand the tree to the specified chart.  Only select the item if it's the chart we are actually displayed.
        /// </summary>
        /// <param name="path">Chart to show.</param>
        public override void SetSelectedChart(FilePathInfo path)
        {
            // Until the model reports this chart's path, the request is kept and applied by the
            // Path handler.
            if (FilePathInfo.IsPathEmpty(_chartPath))
            {
                // We don't know the path of our chart, so save the path so if our path becomes known, then we can select it.
                _currentChart = path;
                return;
            }

            // If this chart is the same as the one we are supposed to show, then select ourselves.
            base.IsSelected = GuiPath.IsPathEquivalent (path, _chartPath);
            // Clears the pending request so the Path handler does not apply it again.
            _currentChart = FilePathInfo.Empty;
        }

        #endregion //Methods
    }

    #endregion //Chart

    #region Internal Chart

    /// <summary>
    /// This class is the viewmodel for internal charts in the chartlist.
    /// </summary>
    internal class ChartlistTreeInternalChartViewModel : ChartlistTreeChartBaseViewModel
    {
        #region Member Variables

        /// <summary>
        /// Chart this tree item node represents.
        /// </summary>
        private readonly ChartlistInternalChart _chart;

        /// <summary>
        /// Indicates if the chart has been disposed.
        /// </summary>
        private bool _isDisposed;
        #endregion //Member Variables

        #region Constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="services">Service provider for services this view model uses.</param>
        /// <param name="chart">Model this tree node represents.</param>
        /// <param name="parentVM">The parent view model.</param>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062", Justification = "Contract.")]
        internal ChartlistTreeInternalChartViewModel(IServiceProvider services, ChartlistInternalChart chart, TreeViewItemViewModel parentVM)
            : base(services, parentVM)
        {
            if (chart == null)
                throw new ArgumentNullException(nameof(chart));

            _chart = chart;

            // set up for property changes from the model
            _modelPropertyChangedActions.Add("Path", (obj) =>
            {
                if (obj is FilePathInfo)
                {
                    _chartPath = (FilePathInfo)obj;
                    OnPropertyChanged(nameof(FullPath));
                    Label = _chartPath.Name;

                    if (!FilePathInfo.IsPathEmpty(_currentChart))
                    {
                        SetSelectedChart(_currentChart);
                    }
                }
            });

            // set up to receive property changed from model, then tell model to send initial data
            Coordinator.ScheduleOnModel(() =>
            {
                _chart.PropertyChangedWithData += ModelPropertyChanged;
                _chart.RequestForCopyOfData(nameof(ChartlistInternalChart.Path));
            });
        } 
        #endregion //Constructor

        #region Properties

        #endregion //Properties

        #region Methods

        /// <summary>
        /// Release resources.
        /// </summary>
        /// <param name="disposing">Dispose has been called.</param>
        protected override void Dispose(bool disposing)
        {
            // Repeat Dispose calls return early, so the handler is removed at most once.
            if (_isDisposed)
            {
                return;
            }

            if (disposing)
            {
                base.Dispose(disposing);

                // Unsubscribing happens on the model thread, where the subscription was made.
                Coordinator.ScheduleOnModel(() =>
                {
                    _chart.PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
            
            _isDisposed = true;

        }
        #endregion //Methods

        /// <summary>
        /// Is this view model the one that represents the specified model
        /// </summary>
        /// <param name="model">Someone has changed the model object this ViewModel represents.</param>
        public override bool ModelIsSameAs(object model)
        {
            return model == _chart;
        }
    }

    #endregion //Internal Chart
}
