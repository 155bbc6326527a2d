/*
 * Wraps one chart tab as a row in the unsaved-charts list. The constructor copies the tab's Label
 * and IsHidden into its own notifying properties and binds them so later changes on the tab flow
 * through. It also exposes two commands. Delete removes the tab's working chart file, if there is
 * one, and then the tab. Restore asks the tab service to unhide the tab and then activate it. The
 * collection view model listens to PropertyChanged on these objects to decide whether the unsaved
 * section is shown.
 */
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq.Expressions;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>
    /// Provides a view model of <see cref="ChartTab"/> objects.
    /// </summary>
    public class UnsavedChartViewModel : ObservableBase
    {
        #region Member variables
        /// <summary>
        /// The Chart Tab Service.
        /// </summary>
        private readonly IChartTabService _tabService;

        /// <summary>
        /// The Chart Tab.
        /// </summary>
        private readonly IChartTab _tab;

        /// <summary>
        /// The delete command.
        /// </summary>
        private readonly StrongRelayCommand _deleteCommand;

        /// <summary>
        /// The restore command.
        /// </summary>
        private readonly StrongRelayCommand _restoreCommand;

        /// <summary>
        /// The value of the <see cref="Label"/> property.
        /// </summary>
        private string _label;

        /// <summary>
        /// The value of the <see cref="IsHidden"/> property.
        /// </summary>
        private bool _isHidden;
        #endregion

        #region Constructor
        [SuppressMessage("Microsoft.Design", "CA1062", Justification = "Contract."), SuppressMessage("Microsoft.Design", "CA1065", Justification = "Contract.")]
        public UnsavedChartViewModel(IChartTabService tabService, IChartsServices chartService, IChartTab tab)
        {
            Contract.Requires(tabService != null);
            Contract.Requires(tab != null);

            _tab = tab;
            _tabService = tabService;
            // chartService is not kept in a field: this closure captures it and uses it only when
            // Delete runs.
            _deleteCommand = new StrongRelayCommand(() =>
            {
                var workingChart = _tab.WorkingChart;

                // A tab with no working chart file has an empty path, so only the tab is removed;
                // otherwise the file is deleted first, passed as a one-item list.
                if (!FilePathInfo.IsPathEmpty(workingChart))
                {
                    // delete from disk, if needed
                    var doc = new ChartDocument(new DocumentInfo(workingChart));
                    chartService.DeleteChartDocuments(new List<ChartDocument>() { doc });
                }
                _tabService.Delete(_tab);
            });

            // Restore goes through the service rather than the tab, so the service's own rules for
            // unhiding and activating apply; the IsHidden binding below then reflects the result
            // here.
            _restoreCommand = new StrongRelayCommand(() =>
            {
                _tabService.Unhide(_tab);
                _tabService.Activate(_tab);
            });

            // The tab's current values are copied in here and kept in sync afterwards, so the view
            // reads Label and IsHidden from this object and never from the tab directly.
            _tab.WeakBind(this, t => t.Label, l =>
            {
                Label = l;
            });

            _tab.WeakBind(this, t => t.IsHidden, h =>
            {
                IsHidden = h;
            });
        }

        #endregion

        #region Commands
        public ICommand DeleteCommand => _deleteCommand;

        public ICommand RestoreCommand => _restoreCommand;
        #endregion

        #region Bound view model properties.
        public string Label
        {
            [DebuggerStepThrough]
            get => _label;
            // Unlike IsHidden, this setter is public and raises the notification itself on every
            // assignment instead of using SetProperty.
            set
            {
                _label = value;
                OnPropertyChanged(nameof(Label));
            }
        }

        public bool IsHidden
        {
            [DebuggerStepThrough]
            get => _isHidden;
            // Private, so only the binding to the tab's IsHidden changes this value.
            private set
            {
                SetProperty(ref _isHidden, value);
            }
        }
        #endregion
    }
}
