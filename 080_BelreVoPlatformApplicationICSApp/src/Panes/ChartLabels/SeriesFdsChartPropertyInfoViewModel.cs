using System;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Property;


namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartLabels
{
    
    
    /// <summary>
    /// View models for a Series FDS Chart Property Info.
    /// </summary>
    public class SeriesFdsChartPropertyInfoViewModel : ViewModelBase
    {

        /// <summary>
        /// The model this serves as front end for.
        /// </summary>
        protected readonly SeriesFdsChartPropertyInfoProxy SeriesPropertyInfoProxy;

        /// <summary>
        /// The model chart poject that is being set.
        /// </summary>
        protected readonly ChartProxy ChartProxy;

        /// <summary>
        /// Bound to the model; the view model exposes it read-only.
        /// </summary>
        readonly BoundProperty<string> _statName;
        readonly BoundProperty<bool> _isEnabled;

        /// <summary>
        /// The name of the FDS Stat this object represents.
        /// </summary>
        public string StatName
        {
            get { return _statName.Value; }
        }
        
        /// <summary>
        /// True if this property was turned on by the user.
        /// </summary>
        public bool IsEnabled
        {
            get { return _isEnabled.Value; }
            set
            {
                // The new value is sent to the model only; IsEnabled changes when the model's
                // IsEnabled property is reported back.
                SeriesPropertyInfoProxy.SetStatsEnabledAsync(value);
            }
        }

        /// <summary>
        /// Constructor for a Series FDS Chart Property Info view model.
        /// </summary>
        /// <param name="serivices"></param>
        /// <param name="chartProxy"></param>
        /// <param name="spip"></param>
        public SeriesFdsChartPropertyInfoViewModel(IServiceProvider serivices, ChartProxy chartProxy, SeriesFdsChartPropertyInfoProxy spip) : base(serivices)
        {
            SeriesPropertyInfoProxy = spip;
            ChartProxy = chartProxy;
            _statName        = BindProperty<string>(SeriesFdsChartPropertyInfo.StatNamePropertyName, SeriesPropertyInfoProxy);
            // The view model property name is passed separately from the model property name, so
            // the change raised for the view uses IsEnabled as its name.
            _isEnabled       = BindProperty<bool>(nameof(IsEnabled), SeriesPropertyInfoProxy, SeriesFdsChartPropertyInfo.IsEnabledPropertyName);

            // Toggling a stat refreshes the chart whether it is turned on or off, unlike the
            // correlation mode handler, which refreshes only while enabled.
            _isEnabled.ValueChanged += (sender, args) =>
            {
                ChartProxy.UpdatePropertiesOnlyAsync();
            };
        }
        
    }
}
