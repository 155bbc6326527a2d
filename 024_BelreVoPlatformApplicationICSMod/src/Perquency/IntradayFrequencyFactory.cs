/*
 * Turns a FrequencySetting into the IntradayFrequency used by the data fetcher. The automatic
 * intraday setting is first resolved by the frequency service from the date span. The resolved
 * unit is then mapped onto an intraday unit, and the setting's interval is kept.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    public static class IntradayFrequencyFactory
    {
        public static IntradayFrequency CreateIntradayFrequency
        (
            FrequencySetting setting, DateSpan dateSpan, IFrequencyService freqLimits
        )
        {
            Contract.Requires(null != setting);
            Contract.Requires(null != dateSpan);
            Contract.Requires(null != freqLimits);

            // Only the AutomaticIntraday setting is replaced, using the service's pick for this
            // span. Any other setting passes through unchanged and must already carry an intraday
            // unit.
            if (FrequencySetting.AutomaticIntraday == setting)
            {
                setting = freqLimits.ComputeIntradayAutomaticFrequency(dateSpan);
            }

            IntradayFrequencyUnit unit;
            // Each of the four intraday units maps one to one. For example, Minutes with interval
            // 5 becomes (Minute, 5).
            if (setting.FreqUnit == FrequencyUnit.Ticks)
            {
                unit = IntradayFrequencyUnit.AllTicks;
            }
            else if (setting.FreqUnit == FrequencyUnit.Seconds)
            {
                unit = IntradayFrequencyUnit.Second;
            }
            else if (setting.FreqUnit == FrequencyUnit.Minutes)
            {
                unit = IntradayFrequencyUnit.Minute;
            }
            else if (setting.FreqUnit == FrequencyUnit.Hours)
            {
                unit = IntradayFrequencyUnit.Hour;
            }
            else
            {
                // Any unit outside ticks, seconds, minutes and hours throws here, such as a day or
                // month unit.
                throw new NotImplementedException("Unknown Intraday Frequency Unit");
            }

            var freq = new IntradayFrequency(unit, setting.Interval);
            return freq;
        }
    }
}
