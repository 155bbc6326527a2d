/*
 * Holds a frequency and a start/end date pair as observable properties, and keeps the frequency
 * valid for the period they span. Setting either date first copies any added or removed fixed time
 * onto the other date. It then re-checks the current frequency through IFrequencyService. An
 * invalid frequency is replaced by the service's correction, which uses the subclass's
 * FailbackFrequency. Frequency changes reach subclasses through OnFrequencyChange, which is wired
 * in the constructor.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    public abstract class PeriodManager : ObservableObject
    {
        #region StaticStuff

        /// <summary>
        /// These names are given to the observable properties created in the constructor, so change
        /// notifications can be matched by name.
        /// </summary>
        public const string FrequencyPropertyName = "Frequency";
        public const string StartDatePropertyName = "StartDate";
        public const string EndDatePropertyName = "EndDate";

        #endregion

        #region Dependant things

        private readonly IServiceProvider _services;
        protected readonly ICS_Chart _chart;

        /// <summary>
        /// Both services are fetched from the provider on every access rather than being stored.
        /// </summary>
        private IDateResolutionService _dateResolver
        {
            get { return _services.GetServiceOrThrow<IDateResolutionService>(); }
        }

        protected IFrequencyService _freqLimits
        {
            get { return _services.GetServiceOrThrow<IFrequencyService>(); }
        }

        #endregion

        #region Backings

        private readonly ObservableProperty<FrequencySetting> _frequency;
        private readonly ObservableProperty<ContextRelativeDate> _startDate;
        private readonly ObservableProperty<ContextRelativeDate> _endDate;

        #endregion

        #region Underlying methods

        /// <summary>
        /// Passed to the frequency service as the fallback whenever an invalid frequency is
        /// corrected.
        /// </summary>
        protected abstract FrequencySetting FailbackFrequency { get; }

        /// <summary>
        /// Inheritors should do things here when the frequency changes
        /// </summary>
        protected virtual void OnFrequencyChange( object sender, ValueChangedEventArgs<FrequencySetting> args )
        {
        }

        #endregion

        #region Period qualifiers

        /// <summary>
        /// Date resolution is skipped until the chart reports it is built.
        /// </summary>
        private bool SuppressOffboxDateResolutionCalls()
        {
            return !_chart.IsChartBuilt();
        }

        public void ValidatePeriod()
        {
            // Before the chart is built, an invalid frequency stays in place until ValidatePeriod
            // runs again afterward.
            if ( SuppressOffboxDateResolutionCalls() )
            {
                return;
            }

            if ( PeriodNeedsFixing() )
            {
                // SetFrequency checks the corrected value again and corrects it once more if it is
                // still invalid.
                FrequencySetting fixedFreq = GetCorrectedFrequency( Frequency );
                SetFrequency( fixedFreq );
            }
        }

        internal DateSpan ComputeCurrentDateRange()
        {
            return _dateResolver.ResolveTimeBetweenDates( StartDate, EndDate );
        }

        protected bool PeriodNeedsFixing()
        {
            return PeriodNeedsFixing( Frequency );
        }

        protected bool PeriodNeedsFixing( FrequencySetting setting )
        {
            Contract.Requires( null != setting );
            // The date range is wrapped in Lazy, so ResolveTimeBetweenDates runs only if the
            // service actually asks for the span.
            bool status = !_freqLimits.IsFrequencyValid( setting, new Lazy<DateSpan>( ComputeCurrentDateRange ), _chart.ChartTypeBehavior );
            return status;
        }

        /// <summary>
        /// Does the date span within the start and end dates have an intersection with the day before and day after?
        /// </summary>
        /// <returns>true if the date span implies non-default, intraday behavior.</returns>
        /// <remarks>
        /// <para>This answers the question of "am I turning intraday ON or OFF by changing dates?"</para>
        /// </remarks>
        public static bool DateSpanNeedsToRemoveFixedTime( IDateResolutionService dateResolver, 
            ContextRelativeDate startDateTime, ContextRelativeDate endDateTime )
        {
            Contract.Requires( null != startDateTime );
            Contract.Requires( null != endDateTime );
            Contract.Requires( null != dateResolver );

            bool result;

            // If neither date carries a fixed time, the answer is false without calling the
            // resolver.
            if ( !startDateTime.IsFixedTime && !endDateTime.IsFixedTime )
            {
                result = false;
            }
            else
            {
                // Times are removed, so only the calendar dates decide whether the span crosses a
                // day boundary.
                ContextRelativeDate startDate = startDateTime.GetDatePortion();
                ContextRelativeDate endDate = endDateTime.GetDatePortion();
                result = dateResolver.ResolveTimeBetweenDates( startDate, endDate ).CrossesDayBoundary;
            }

            return result;
        }
        #endregion
        #region Proper methods

        public FrequencySetting Frequency
        {
            get { return _frequency.Value; }
        }

        public ContextRelativeDate StartDate
        {
            get { return _startDate.Value; }
        }

        public ContextRelativeDate EndDate
        {
            get { return _endDate.Value; }
        }

        public void SetFrequency( FrequencySetting frequency )
        {
            Contract.Requires( null != frequency );
            // Unlike ValidatePeriod, this check runs even while the chart is not yet built.
            if ( PeriodNeedsFixing( frequency ) )
            {
                frequency = GetCorrectedFrequency( frequency );                
            }
            // This assignment can raise ValueChanged, which the constructor routes to
            // OnFrequencyChange.
            _frequency.Value = frequency;
        }

        protected FrequencySetting GetCorrectedFrequency( FrequencySetting invalidFrequency )
        {
            FrequencySetting corrected = _freqLimits
                .GetCorrectedFrequency( invalidFrequency, ComputeCurrentDateRange(), FailbackFrequency, _chart.ChartTypeBehavior );
            return corrected;
        }

        public void SetStartDate( ContextRelativeDate startDate )
        {
            Contract.Requires( null != startDate );

            // The old start is read before it is overwritten, so SyncIsFixedTime can compare old
            // and new values. For example, if the old start had no time and the new start has
            // 09:30, an end date without a time also gets 09:30.
            _endDate.Value = FixedTimeBindingHelpers.SyncIsFixedTime( _startDate.Value, startDate, EndDate );
            _startDate.Value = startDate;

            // Dates change first and the frequency is checked after, so the check uses the new
            // span.
            ValidatePeriod();
        }

        public void SetEndDate( ContextRelativeDate endDate )
        {
            Contract.Requires( null != endDate );

            // This mirrors SetStartDate: the start is synced from the old and new end before the
            // end is replaced.
            _startDate.Value = FixedTimeBindingHelpers.SyncIsFixedTime( _endDate.Value, endDate, StartDate );
            _endDate.Value = endDate;

            ValidatePeriod();
        }

        #endregion

        #region Constructor
        /// <param name="chart">The chart, for which we will use positively to prevent services from initiating
        /// expensive calls to the backing on their own terms (announcements).</param>
        protected PeriodManager( ICS_Chart chart, FrequencySetting freq, ContextRelativeDate startDate, ContextRelativeDate endDate,
                           IServiceProvider services )
        {
            Contract.Requires( null != freq );
            Contract.Requires( null != startDate );
            Contract.Requires( null != endDate );
            Contract.Requires( null != services );
            Contract.Requires( null != chart );

            // The properties start with the given values, so the constructor performs no
            // validation.
            _frequency = CreateProperty( FrequencyPropertyName, freq );
            _startDate = CreateProperty( StartDatePropertyName, startDate );
            _endDate = CreateProperty( EndDatePropertyName, endDate );

            _services = services;
            _chart = chart;

            // The handler is attached last, after _services and _chart are assigned, because
            // overrides such as ChartPeriodManager's read _chart.
            _frequency.ValueChanged += OnFrequencyChange; 
        }

        #endregion
    }
}
