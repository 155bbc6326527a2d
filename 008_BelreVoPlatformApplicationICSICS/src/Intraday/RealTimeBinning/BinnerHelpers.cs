/*
 * Time arithmetic for bins: stepping from one bucket start to the next, and snapping a time down
 * to its unit. Only Second, Minute and Hour are handled; any other unit, AllTicks included, throws
 * NotImplementedException.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.EmptyBinFiller;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning
{
    static class BinnerHelpers
    {
        public static DateTime GenerateNextBucket(DateTime time, IntradayFrequency freq)
        {
            Contract.Requires(freq != null);
            switch (freq.Unit)
            {
                case IntradayFrequencyUnit.Second:
                    // Advances by Interval units: 10:37:00 with a 5-minute frequency gives
                    // 10:42:00.
                    return time.AddSeconds(freq.Interval);
                case IntradayFrequencyUnit.Minute:
                    return time.AddMinutes(freq.Interval);
                case IntradayFrequencyUnit.Hour:
                    return time.AddHours(freq.Interval);
                default:
                    throw new NotImplementedException("Frequency type not supported.");
            }
        }

        public static DateTime GetNearestBucketDateTime(DateTime dt, IntradayFrequency freq)
        {
            Contract.Requires(freq!= null);
            switch (freq.Unit)
            {
                // Truncates to the unit and ignores Interval: 10:37:45 at 5 minutes gives
                // 10:37:00, not 10:35:00. Sub-second parts are dropped and the result's Kind is
                // Unspecified.
                case IntradayFrequencyUnit.Second:
                    return new DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);
                case IntradayFrequencyUnit.Minute:
                    return new DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0);
                case IntradayFrequencyUnit.Hour:
                    return new DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, 0, 0);
                default:
                    throw new NotImplementedException("Frequency type not supported.");
            }
        }
    }
}
