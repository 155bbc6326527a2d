using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Application.Services;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Projects
{
    /// <summary>
    /// This class is the viewmodel for online charts in the chartlist.
    /// </summary>
    internal class ChartlistTreeOnlineChartViewModel : ChartlistTreeChartBaseViewModel
    {
        #region Member Variables

        /// <summary>
        /// Chart this tree item node represents.
        /// </summary>
        private readonly OnlineFileInfo _chart;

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
        internal ChartlistTreeOnlineChartViewModel(IServiceProvider services, OnlineFileInfo chart, TreeViewItemViewModel parentVM)
            : base(services, parentVM)
        {
            // Explicit null check, unlike the Contract.Requires calls elsewhere.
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

                    // A SetSelectedChart call that arrived before the path was known is applied
                    // now.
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
                _chart.RequestForCopyOfData(OnlineFileSystemItemInfo.PathProperty);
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
            // A second Dispose call does nothing, so the handler is never unsubscribed twice.
            if (_isDisposed)
            {
                return;
            }

            if (disposing)
            {
                // base.Dispose(bool) is abstract in BaseViewModel, so this call goes to an
                // override in an intermediate class.
                base.Dispose(disposing);

                // Unsubscribing happens on the model thread, the same thread that subscribed.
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
            // Reference equality with the exact model object this node was built for.
            return model == _chart;
        }
    }
}
