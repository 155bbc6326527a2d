/*
 * Drives the quick frequency menu for a chart or for one series on it. The static factories choose
 * a private subclass, and the base constructor binds the chart's start and end dates so that any
 * change clears the cached resolved period, which is rebuilt on the next read. When the menu
 * opens, the subclass supplies fresh candidate items, each non-historical one is checked against
 * the resolved date range, and the result replaces AvailableFrequencies. Each subclass also binds
 * its target's Frequency so SelectedFrequency is rebuilt as a new item, and items push a choice
 * back by calling SetFrequencyAsync on their chart or series.
 */
namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Linq.Expressions;
    using Core;
    using General;
    using General.ChartTypeBehavior;


    using General.Frequency;
    using General.Utilities;

    using Model;
    using Model.Proxies;
    using Model.Services;
    using Parameters;


    using Parameters.UI;
    using Utilities;

    using BelreVo.Platform.Application.ICS.Model.Perquency;
    using BelreVo.Platform.Application.ICS.Application.Services;

    public abstract class QuickFrequencyViewModel : ParameterViewModel<ChartFrequencyParameter>
	{
		#region Fields
		/// <summary>
		/// Suffix for automatic frequencies shown resolved: a resolved description "Daily" is
		/// displayed as "Daily (A)".
		/// </summary>
		protected const string AutoFrequencyFormat = "{0} (A)";

        private readonly IServiceProvider _services;

        private IEnumerable<FrequencyItemViewModel> _availableFrequencies;
        private ResolvedPeriodInfo _resolvedPeriodInfo;
        private FrequencyItemViewModel _selectedFrequency;
        #endregion

        #region Properties
        public IEnumerable<FrequencyItemViewModel> AvailableFrequencies
        {
            get
            {
                return this._availableFrequencies;
            }

            private set
            {
                this.SetProperty(ref _availableFrequencies, value, nameof(AvailableFrequencies));
            }
        }

        public bool CanChangeChartFrequency
        {
            get
            {
                // A missing chart or chart type behavior falls back to allowing the change.
                return this.Parameter.Chart?.ChartTypeBehavior?.CanChangeChartFrequency ?? true;
            }
        }

        public ResolvedPeriodInfo ResolvedPeriodInfo
        {
            get
            {
                // A null field means stale: the date bindings set it to null, and the next read
                // recomputes and caches the period.
                if (this._resolvedPeriodInfo == null)
                {
                    this._resolvedPeriodInfo = this.RecalculateResolvedPeriodInfo();
                }

                return this._resolvedPeriodInfo;
            }
            set
            {
                this._resolvedPeriodInfo = value;
                // Raised even when the value is null, so listeners re-read the getter and force a
                // recomputation.
                this.OnPropertyChanged(ResolvedPeriodInfoPropertyName);
            }
        }

        internal const string ResolvedPeriodInfoPropertyName = "ResolvedPeriodInfo";

        public FrequencyItemViewModel SelectedFrequency
        {
            get
            {
                return this._selectedFrequency;
            }
            set
            {
                this.SetProperty(ref _selectedFrequency, value, QuickFrequencyViewModel.SelectedFrequencyPropName);
            }
        }

        public const string SelectedFrequencyPropName = "SelectedFrequency";
        #endregion

        #region Static Methods
        /// <summary>
        /// Builds the chart-level variant, whose list drops tick and second frequencies and whose
        /// null chart frequency maps to Automatic; GetServiceOrThrow throws if no parameter
        /// registry is registered.
        /// </summary>
        public static QuickFrequencyViewModel CreateForChart(ChartProxy chart, IServiceProvider services)
        {
            Contract.Requires(chart != null);
            Contract.Requires(services != null);

            return new ChartQuickFrequencyViewModel(services, new ChartFrequencyParameter(chart), services.GetServiceOrThrow<IParameterRegistry>());
        }

        /// <summary>
        /// Builds the series-level variant, whose list starts with a ChartFrequency entry and hides
        /// fiscal frequencies unless the series supports them.
        /// </summary>
        public static QuickFrequencyViewModel CreateForSeries(SeriesProxy series, ChartProxy chart, IServiceProvider services)
        {
            Contract.Requires(series != null);
            Contract.Requires(chart != null);
            Contract.Requires(services != null);

            return new SeriesQuickFrequencyViewModel(series, services, new ChartFrequencyParameter(chart), services.GetServiceOrThrow<IParameterRegistry>());
        }
        #endregion

        #region Constructors
        protected QuickFrequencyViewModel(IServiceProvider services, ChartFrequencyParameter parameter, IParameterRegistry registry)
            : base(parameter, registry)
        {
            Contract.Requires(services != null);

            _services = services;
            
            // Either date changing invalidates the cached period; the available list itself is
            // only refreshed when the menu next opens.
            this.Parameter.Chart.WeakBind(this, c => c.StartDate, _ => this.ResolvedPeriodInfo = null);
            this.Parameter.Chart.WeakBind(this, c => c.EndDate, _ => this.ResolvedPeriodInfo = null);
        }
        #endregion

        #region Methods

        /// <summary>
        /// With either date missing, the period is N/A at both ends with DateSpan.Max as its range;
        /// otherwise the date resolution service resolves the dates in the host time zone.
        /// </summary>
        private ResolvedPeriodInfo RecalculateResolvedPeriodInfo()
        {
            if(this.Parameter.Chart.StartDate == null || this.Parameter.Chart.EndDate == null)
            {
                return new ResolvedPeriodInfo(BelreVo.Platform.Application.ICS.Utilities.NA.Val, BelreVo.Platform.Application.ICS.Utilities.NA.Val, DateSpan.Max);
            }

            IDateResolutionService dateResolutionService = this._services.GetServiceOrThrow<IDateResolutionService>();
            return dateResolutionService.ResolvePeriodInfo(this.Parameter.Chart.StartDate, this.Parameter.Chart.EndDate, this._services.GetServiceOrThrow<IHostSettingsService>().TimeZone);
        }

        private void RecomputeAvailableFrequencies()
        {
            // Without a chart type behavior the previous list is kept unchanged, and
            // GetCompatibleFrequencies is never reached.
            if(this.Parameter.Chart.ChartTypeBehavior == null)
            {
                return;
            }

            var frequencyVMs = this.GetCompatibleFrequencies();

            foreach (FrequencyItemViewModel frequencyVM in frequencyVMs)
            {
                //every frequency other than the chart frequency is re-evaluated against our date span
                if(frequencyVM.Value.Type != FrequencyType.Historical)
                {
                    var frequencyService = this._services.GetServiceOrThrow<IFrequencyService>();
                    // Reading ResolvedPeriodInfo here computes and caches it on the first item if
                    // stale, so later items reuse the same range.
                    frequencyVM.IsValid = frequencyService.IsFrequencyValid(frequencyVM.Value, this.ResolvedPeriodInfo.DateRange, this.Parameter.Chart.ChartTypeBehavior);
                }
            }

            // A new list instance is assigned every time, holding the items whose IsValid was just
            // updated.
            this.AvailableFrequencies = new List<FrequencyItemViewModel>(frequencyVMs);
        }

        /// <summary>
        /// Implementations return newly created items; the base class then mutates their IsValid
        /// flags.
        /// </summary>
        protected abstract IList<FrequencyItemViewModel> GetCompatibleFrequencies();

        /// <summary>
        /// The only trigger for rebuilding the list, so validity reflects the dates at the moment
        /// the menu opens.
        /// </summary>
        internal void OnMenuOpened()
        {
            this.RecomputeAvailableFrequencies();
        }
        #endregion

        #region Inner Classes
        private class SeriesQuickFrequencyViewModel : QuickFrequencyViewModel
        {
            /// <summary>
            /// Menu item that targets a series and tracks the series' Frequency to update its
            /// checked state.
            /// </summary>
            private class SeriesFrequencyItemViewModel : FrequencyItemViewModel
            {
                private readonly SeriesProxy _series;

                public SeriesFrequencyItemViewModel(FrequencySetting setting, SeriesProxy series, QuickFrequencyViewModel frequencySelectorVM, IServiceProvider services)
                    : base(setting, frequencySelectorVM, services)
                {
                    Contract.Requires(series != null);

                    this._series = series;

                    //if we ever get a Frequency change that doesnt match us, make sure I am unselected
                    series.WeakBind(this, s => s.Frequency, this.SetChecked);
                }

                public override string DisplayDescription
                {
                    get
                    {
                        // Resolution happens only when both the series and this item are
                        // AutomaticIntraday; the date range is passed lazily and Daily is given as
                        // the provisional frequency.
                        if (_series.Frequency == FrequencySetting.AutomaticIntraday && this.Value == FrequencySetting.AutomaticIntraday)
                        {
                            FrequencySetting resolvedSeriesFreq = this._services.GetServiceOrThrow<IFrequencyService>().ResolveAutomaticFrequency(this.Value, new Lazy<DateSpan>(() => this._frequencySelectorVM.ResolvedPeriodInfo.DateRange), FrequencySetting.Daily);
                            return string.Format(AutoFrequencyFormat, resolvedSeriesFreq.DisplayDescription);
                        }

                        return Value.DisplayDescription;
                    }
                }
                protected override void Apply()
                {
                    LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new { seriesOptions = this.Value.LogDescription });
                    // Usage is logged before the frequency is sent to the series.
                    _series.SetFrequencyAsync(Value);
                }
            }

            private readonly SeriesProxy _series;

            public SeriesQuickFrequencyViewModel
                (
                    SeriesProxy series,
                    IServiceProvider services, 
                    ChartFrequencyParameter parameter, 
                    IParameterRegistry registry
                )
                : base(services, parameter, registry)
            {
                Contract.Requires(series != null);


                this._series = series;

                // Each series frequency change builds a new selected item; a null series frequency
                // is treated as ChartFrequency.
                series.WeakBind(this, ser => ser.Frequency, seriesFreq =>
                {                    
                    this.SelectedFrequency = new SeriesFrequencyItemViewModel(seriesFreq ?? FrequencySetting.ChartFrequency, series, this, _services);
                });
            }

            /// <summary>
            /// Example: with four default settings of which one is fiscal and no fiscal support,
            /// the list is ChartFrequency plus three items, four in total.
            /// </summary>
            protected override IList<FrequencyItemViewModel> GetCompatibleFrequencies()
            {
                bool showFiscal = this._series.SeriesMenuInfo.SupportsFiscal;
                List<FrequencyItemViewModel> compatibleFrequencyFrequencyItemVMs = new List<FrequencyItemViewModel>();

                // An empty list is returned when the chart has no chart type behavior.
                if (this.Parameter.Chart.ChartTypeBehavior == null)
                {
                    return compatibleFrequencyFrequencyItemVMs;
                }

                //First item on the list is the chart frequency
                compatibleFrequencyFrequencyItemVMs.Add(new SeriesFrequencyItemViewModel(FrequencySetting.ChartFrequency, this._series, this, this._services));

                var unfilteredFrequencies = showFiscal ? this.Parameter.Chart.ChartTypeBehavior.GetDefaultFrequencySettings() : this.Parameter.Chart.ChartTypeBehavior.GetDefaultFrequencySettings().Where((freq) => !freq.IsFiscalFrequency);

                compatibleFrequencyFrequencyItemVMs.AddRange(unfilteredFrequencies.Select(freq => new SeriesFrequencyItemViewModel(freq, _series, this, _services)));

                return compatibleFrequencyFrequencyItemVMs;
            }
        }

        /// <summary>
        /// Limits the frequency list to frequencies other than ticks and seconds.
        /// </summary>
        private class ChartQuickFrequencyViewModel : QuickFrequencyViewModel
        {
            /// <summary>
            /// Accepts a setting unless its unit equals Ticks or Seconds.
            /// </summary>
            private static bool IsFrequencyAllowed(FrequencySetting frequency)
            {
                return !frequency.FreqUnit.Equals(FrequencyUnit.Ticks) &&
                       !frequency.FreqUnit.Equals(FrequencyUnit.Seconds);
            }

            #region Inner Types
            /// <summary>
            /// Menu item that targets the chart and tracks the chart's Frequency to update its
            /// checked state.
            /// </summary>
            private class ChartFrequencyItemViewModel : FrequencyItemViewModel
            {
                private readonly ChartProxy _chart;

                public ChartFrequencyItemViewModel(FrequencySetting setting, ChartProxy chart, QuickFrequencyViewModel frequencySelectorVM, IServiceProvider services)
                    : base(setting, frequencySelectorVM, services)
                {
                    Contract.Requires(chart != null);

                    this._chart = chart;

                    //if we ever get a Frequency change that doesnt match us, make sure I am unselected
                    chart.WeakBind(this, s => s.Frequency, this.SetChecked);
                }

                public override string ShortDisplayDescription
                {
                    get
                    {
                        //if we are currently auto, the short description (toolbar) needs to resolve the automatic.
                        //the resolution is based on the date span
                        if (this._chart.Frequency.IsAutomatic() && this.Value.IsAutomatic())
                        {
                            DateTime startAbs = this._frequencySelectorVM.ResolvedPeriodInfo.AbsoluteStartDateTime;
                            DateTime endAbs = this._frequencySelectorVM.ResolvedPeriodInfo.AbsoluteEndDateTime;
                            // Absolute span regardless of order: a start five days after the end
                            // still yields five days.
                            var diff = startAbs.CompareTo(endAbs) > 0 ? startAbs.Subtract(endAbs) : endAbs.Subtract(startAbs);
                            // The span-based end-of-day frequency is passed as the provisional
                            // value alongside the lazily read date range.
                            var provisionalFreq = Util.ComputeEndOfDayAutoFrequencyFromSpan(diff);

                            FrequencySetting resolvedChartFreq = this._services.GetServiceOrThrow<IFrequencyService>().ResolveAutomaticFrequency(this.Value, new Lazy<DateSpan>(() => this._frequencySelectorVM.ResolvedPeriodInfo.DateRange), provisionalFreq);
                            return string.Format(AutoFrequencyFormat, resolvedChartFreq.ShortDisplayDescription);
                        }

                        return this.Value.ShortDisplayDescription;
                    }
                }

                protected override void Apply()
                {
                    _chart.SetFrequencyAsync(Value);
                }
            }
            #endregion

            #region Constructors
            public ChartQuickFrequencyViewModel
                (
                    IServiceProvider services, 
                    ChartFrequencyParameter parameter, 
                    IParameterRegistry registry
                 ) 
                : base(services, parameter, registry) 
            {
                // A null chart frequency maps to Automatic, unlike the series variant, which maps
                // null to ChartFrequency.
                parameter.Chart.WeakBind(this, chart => chart.Frequency, (chartFreq) =>
                {
                    SelectedFrequency = new ChartFrequencyItemViewModel(chartFreq ?? FrequencySetting.Automatic, parameter.Chart, this, _services);                    
                });
            }
            #endregion

            #region Methods
            protected override IList<FrequencyItemViewModel> GetCompatibleFrequencies()
            {
                // No ChartFrequency entry is added here, and ChartTypeBehavior is not null-checked
                // because RecomputeAvailableFrequencies returns before calling this when it is
                // null.
                var chartFrequencies = this.Parameter.Chart.ChartTypeBehavior.GetDefaultFrequencySettings().Where((frequency) => IsFrequencyAllowed(frequency)).Select(frequency => new ChartFrequencyItemViewModel(frequency, Parameter.Chart, this, _services));
                return new List<FrequencyItemViewModel>(chartFrequencies);
            }
            #endregion
        }
        #endregion
    }
}
