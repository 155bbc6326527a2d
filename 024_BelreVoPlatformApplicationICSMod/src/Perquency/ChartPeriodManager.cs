using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    /// <summary>
    /// Because periods belong to series, but intrinsically are more powerful than what series will allow for a "chart
    /// period", we need a PeriodManager for charts with some slightly different behavior.  
    /// </summary>
    /// <remarks>
    /// <para>Context: chart periods do not have an exposed graphical control (ie. series calendar control), and therefore
    /// don't care about strictness.</para>
    /// </remarks>
    public class ChartPeriodManager : PeriodManager
    {
        public ChartPeriodManager( IServiceProvider services, ICS_Chart chart )
            : base( chart, FrequencySetting.Automatic, ContextRelativeDate.Default, ContextRelativeDate.Default, services )
        {
            EnableDefaultingChildrenOnFrquencyTransition = true;
        }

        public bool EnableDefaultingChildrenOnFrquencyTransition { get; set; }

        protected override void OnFrequencyChange( object sender, ValueChangedEventArgs<FrequencySetting> args )
        {
            // A null on either side is ignored, because the type of a transition cannot be
            // compared then.
            if ( null == args.NewValue || null == args.OldValue )
            {
                return;
            }

            // Only a change of frequency type, for example between intraday and end-of-day, resets
            // the series; a change of interval within the same type does not.
            if ( args.OldValue.Type != args.NewValue.Type )
            {
                OnFrequencyTypeTransition();
            }
        }

        private void OnFrequencyTypeTransition()
        {
            if ( !EnableDefaultingChildrenOnFrquencyTransition )
            {
                return;
            }

            foreach ( ICS_Plot plot in _chart.Plots )
            {
                foreach ( ICS_Series series in plot.GetPrimarySeriesList() )
                {
                    // Points each primary series back at the chart frequency so that it follows
                    // the new type.
                    series.Frequency = FrequencySetting.ChartFrequency;                    
                }
            }
        }

        protected override FrequencySetting FailbackFrequency
        {
            get { return FrequencySetting.Automatic; }
        }

        public FrequencySetting CalculateAutoFrequency()
        {
            //note, we cannot use Frequency because that may be calendarized
            FrequencySetting autoSetting = FrequencySetting.Automatic;

            // Starts from Automatic rather than Frequency, and corrects it first if it is invalid
            // for the current date span.
            if ( PeriodNeedsFixing( autoSetting ) )
            {
                autoSetting = GetCorrectedFrequency( autoSetting );
            }

            if ( autoSetting.Type == FrequencyType.Historical )
            {
                return _freqLimits.ResolveEndOfDayAutoFrequencyFromDates( StartDate, EndDate );
            }
            return _freqLimits.ComputeIntradayAutomaticFrequency( ComputeCurrentDateRange() );
        }
    }
}
