/*
 * Builds the toolbar's list of optional report data toggles. It merges every option published in
 * the data view's ReportViewOptionalDataInfo by DataId, and marks each option active if the
 * chart's DefaultEnabledDataIds contains it. The list is rebuilt when that chart collection
 * changes or when the data view raises PropertyChanged for ReportViewOptionalDataInfo. Toggling an
 * option writes the new state back to the chart through SetDefaultEnabledDataIdAsync.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    public class ReportViewToolbarViewModel : ViewModelBase
    {
        private readonly DataViewPluginViewModel _dataView;
        private readonly ChartProxy _chart;
        private readonly ComputedProperty<IList<DefaultReportDataInfoOptionViewModel>> _optionalData;

        public IList<DefaultReportDataInfoOptionViewModel> OptionalData { get { return _optionalData.Value; } }
        
        public ReportViewToolbarViewModel(ChartProxy chart, DataViewPluginViewModel dataview, IServiceProvider services) : base(services)
        {
            Contract.Requires(chart != null);
            Contract.Requires(dataview != null);
            _dataView = dataview;
            _chart = chart;
            // ComputeOptions runs as a computed property, and the dependency registered next ties
            // recomputation to changes in the chart's DefaultEnabledDataIds.
            _optionalData = ComputeProperty("OptionalData", ComputeOptions);
            _optionalData.AddCollectionDependency(_chart, "DefaultEnabledDataIds");
            _dataView.PropertyChanged += DataviewOnPropertyChanged;
        }

        private void DataviewOnPropertyChanged(object sender, PropertyChangedEventArgs propertyChangedEventArgs)
        {
            // Only this property name triggers a rebuild, and other data view changes are ignored.
            if(propertyChangedEventArgs.PropertyName == "ReportViewOptionalDataInfo")
            {
                _optionalData.Recompute();
            }
        }

        private IList<DefaultReportDataInfoOptionViewModel> ComputeOptions()
        {
            var combinedOptions = new Dictionary<string, OptionalReportDataInfo>();
            // Each entry's Value is itself a sequence of options, and they are flattened into one
            // stream. A later option with the same DataId overwrites an earlier one, so two
            // sources both offering "x" yield a single "x" toggle taken from the last source.
            foreach (var optionalReportDataInfo in _dataView.ReportViewOptionalDataInfo.Select(val => val.Value).SelectMany(val => val))
            {
                combinedOptions[optionalReportDataInfo.DataId] = optionalReportDataInfo;
            }

            var tempList = new List<DefaultReportDataInfoOptionViewModel>();
            foreach (var option in combinedOptions.Values)
            {
                // Active state is a snapshot taken at compute time. Every rebuild creates fresh
                // option instances.
                bool isActive = _chart.DefaultEnabledDataIds.Contains(option.DataId);
                tempList.Add(new DefaultReportDataInfoOptionViewModel(option.DisplayName.GetReportTitle(), option.DataId, _chart, isActive, Services));
            }
            return tempList;
        }

        /// <summary>
        /// A single toggle bound to one DataId. It keeps its own observable IsActive so the UI
        /// updates right away, and it forwards each change to the chart.
        /// </summary>
        public class DefaultReportDataInfoOptionViewModel : ViewModelBase
        {
            private readonly string _displayName;
            private readonly string _dataId;
            private readonly ChartProxy _chart;
            private readonly ObservableProperty<bool> _isActive;
            
            public string DisplayName => _displayName;

            public bool IsActive
            {
                get
                {
                    return _isActive.Value;
                }
                set
                {
                    // The local value is set before the chart call, so the toggle shows the new
                    // state whatever the chart call's outcome. The call's return value, if any, is
                    // not used.
                    _isActive.Value = value;
                    _chart.SetDefaultEnabledDataIdAsync(_dataId, value);
                }
            }

            public DefaultReportDataInfoOptionViewModel(string displayName, string dataId, ChartProxy chart, bool isActivated, IServiceProvider services) : base(services)
            {
                Contract.Requires(displayName != null);
                Contract.Requires(dataId != null);
                Contract.Requires(chart != null);
                _displayName = displayName;
                _dataId = dataId;
                _chart = chart;
                // The initial state only seeds the observable property and is not sent back to the
                // chart.
                _isActive = CreateProperty("IsActive", isActivated);
            }
        }
    }
}
