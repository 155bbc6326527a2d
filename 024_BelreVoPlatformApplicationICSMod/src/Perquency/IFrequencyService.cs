using System;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.PcmHelpers;
using log4net;
using System.Diagnostics.Contracts;


namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    /// <summary>
    /// Interface to resolve frequencies, check frequency validity, etc.
    /// </summary>
    public interface IFrequencyService
    {
        /// <summary>
        /// Depending on the date range resolve the minimum valid frequency setting that should be used. The logic takes into accounts technical parameters also.
        /// </summary>
        bool TryGetMinimumValidFrequency(DateSpan dateRange, out FrequencySetting setting);

        /// <summary>
        /// Returns true if the current frequency is valid for the date range.
        /// </summary>
        bool IsFrequencyValid(FrequencySetting frequency, DateSpan dateRange, ChartBehavior chartBehavior);

        /// <summary>
        /// True if the frequency is valid for the range, INCLUDING the effects of technical parameters. Use this function instead of 
        /// <see cref="IsFrequencyValid(FrequencySetting, DateSpan, ChartBehavior)"/> if technical params may be
        /// in effect. (That one tells if a frequency setting is appropriate ASSUMING NO technical parameters.)
        /// </summary>
        bool IsFrequencyValid(FrequencySetting frequency, Lazy<DateSpan> dateRange, ChartBehavior chartBehavior);

        /// <summary>
        /// Provides an async version of <see cref="IsFrequencyValid(FrequencySetting, DateSpan, ChartBehavior)"/>
        /// </summary>
        Task<bool> IsFrequencyValidAsync(FrequencySetting frequency, DateSpan dateRange, ChartBehavior chartBehavior);

        /// <summary>
        /// Gets the first DateTime value for which the given frequency is valid, given the end of period date.
        /// </summary>
        ContextRelativeDate GetValidStartDate(FrequencySetting frequency, ContextRelativeDate endDateTime);

        /// <summary>
        /// Provides an async version of <see cref="GetValidStartDate"/>
        /// </summary>
        Task<ContextRelativeDate> GetValidStartDateAsync(FrequencySetting frequency, ContextRelativeDate endDateTime);

        /// <summary>
        /// Provides an async version of <see cref="GetCorrectedFrequency"/>
        /// </summary>
        Task<FrequencySetting> GetCorrectedFrequencyAsync(FrequencySetting toCorrect, DateSpan dateRange,
            FrequencySetting failbackFreq, ChartBehavior chartBehavior);

        /// <summary>
        /// Returns a FrequencySetting equivalent of the "toCorrect" parameter if allowed to fit the given date range.  Takes into account
        /// the DayMin and possibly the weekday technical parameters.
        /// 
        /// If frequency is not valid in the current configuration for data then, return the closet valid sibling above the current 
        /// frequency found by the ordering id property.
        /// </summary>
        /// <param name="failbackFreq">The frequency to return if no alternate frequency meets the criteria provided.  This is normally the frequency to be corrected.</param>
        FrequencySetting GetCorrectedFrequency(FrequencySetting toCorrect, DateSpan dateRange,
            FrequencySetting failbackFreq, ChartBehavior chartBehavior);

        /// <summary>
        /// Provides an overriden version of <see cref="GetCorrectedFrequency"/>  that uses a Lazy<DateSpan> factory.
        /// </summary>
        FrequencySetting GetCorrectedFrequency(FrequencySetting toCorrect, Lazy<DateSpan> dateRange,
            FrequencySetting failbackFreq, ChartBehavior chartBehavior);

        /// <summary>
        /// Calculates the intraday frequency setting based on the dateSpan. For example, if the date span contains 2000 intraday ticks, this function will return the
        /// greater than 2000 from the value list in the chart library. If autofrequency is specified it's resolved first.
        /// 
        /// If the given date range is the default, the overall default is returned.
        /// </summary>
        FrequencySetting ComputeIntradayAutomaticFrequency(DateSpan dateSpan);

        /// <summary>
        /// Resolves the frequency setting if it is auto frequency (AF).
        /// </summary>
        FrequencySetting ResolveAutomaticFrequency(FrequencySetting toResolve, Lazy<DateSpan> currentDateRange, FrequencySetting currentAutoFreq);

        /// <summary>
        /// Picks the automatic end-of-day frequency from the start and end dates alone.
        /// </summary>
        FrequencySetting ResolveEndOfDayAutoFrequencyFromDates(ContextRelativeDate startDate,
            ContextRelativeDate endDate);
    }
}
