/*
 * Event argument types passed between the PCM view model, the platform and the chart processor.
 * View-model events carry a PcmMode, the UseHiLowDates flag and an optional date pair. Setup
 * arguments describe the primary, comparison and benchmark series. Processor results return a list
 * of PcmPoint values. Slider events carry a begin and end date or, for recalculation, nothing.
 * None of these types validates its data.
 */
using System;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

namespace BelreVo.Platform.Application.ICS.General.PcmPlugin
{
    /// <summary>
    /// Either date may be null. The pair cannot be changed after construction.
    /// </summary>
    public class ChartDatePair
    {
        public ChartDatePair(DateTime? startDate, DateTime? endDate)
        {
            _startDate = startDate;
            _endDate = endDate;
        }

        private readonly DateTime? _startDate;
        private readonly DateTime? _endDate;

        public DateTime? StartDate
        {
            get { return _startDate; }
        }
        public DateTime? EndDate
        {
            get { return _endDate; }
        }
    }

    /// <summary>
    /// The fields are public and unset by default, so StartEndDates stays null unless the sender
    /// assigns it.
    /// </summary>
    public class PcmViewModelEventArgs : ViewModelEventArgs
    {
        public PcmMode PcmMode;
        public bool UseHiLowDates;
        public ChartDatePair StartEndDates;
    }

    public class EnablePcmEventArgs : ViewModelEventArgs
    {
    }

    public class DisablePcmEventArgs : ViewModelEventArgs
    {
    }
    /// <summary>
    /// Comps and Benchmark stay null unless assigned, and IsBenchmarkSeriesVisible defaults to
    /// false.
    /// </summary>
    public class SetupPcmViewEventArgs : ProcessorEventArgs
    {
        public PcmMode PcmMode;
        public PcmPrimarySeriesData Primary;
        public System.Collections.Generic.List<PcmSeriesData> Comps;
        public PcmSeriesData Benchmark;
        public bool IsBenchmarkSeriesVisible { get; set; }

        public class PcmSeriesData
        {
            public string Ticker { get; private set; }

            public string CompanyName { get; private set; }

            public PcmSeriesData(string ticker, string companyName)
            {
                this.Ticker = ticker;
                this.CompanyName = companyName;
            }
        }

        /// <summary>
        /// Adds the fetched currency name to the ticker and company name that the base class holds.
        /// </summary>
        public class PcmPrimarySeriesData : PcmSeriesData
        {
            public string FetchedCurrencyName { get; private set; }

            public PcmPrimarySeriesData(string ticker, string companyName, string fetchedCurrencyName)
                : base(ticker, companyName)
            {
                this.FetchedCurrencyName = fetchedCurrencyName;
            }
        }
    }

    // for PCM Calls from chart processor back to platform
    // manage PCMPostProcesser output events and mapping to generalized C++ output events
    public class PcmProcessorEventArgs : ProcessorEventArgs
    {
        public PcmMode PcmMode;
        /// <summary>
        /// Entries can be any PcmPoint subtype, such as ChangeValue, PointInRange&lt;T&gt; or
        /// PointPair&lt;T&gt;, so readers must check the runtime type.
        /// </summary>
        public System.Collections.Generic.List<PcmPoint> Points;   // pcm uses calculated series processor
    };

    // for slider changes from platform to chart processor
    public class MoveSliderEventArgs : ProcessorEventArgs
    {
        /// <summary>
        /// Unlike ChartDatePair, both dates are required and cannot be null. Nothing checks that
        /// begin precedes end.
        /// </summary>
        public MoveSliderEventArgs(DateTime begin, DateTime end)
        {
            _startDate = begin;
            _endDate = end;
        }

        readonly DateTime _startDate;
        readonly DateTime _endDate;

        public DateTime StartDate
        {
            get { return _startDate; }
        }
        public DateTime EndDate
        {
            get { return _endDate; }
        }
    }

    /// <summary>
    /// Carries no data; the event type alone requests the recalculation.
    /// </summary>
    public class RecalculateSliderEventArgs : ProcessorEventArgs
    {
    }
}
