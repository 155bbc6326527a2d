/*
 * Holds the fx rate requests derived from an intraday request. These are a pair of time-sales
 * requests for LAST_DATE_TIME_1 and LAST_1 over the same ticker, frequency and time range, plus a
 * real-time request for both fields. Each request is created only when the intraday request needs
 * that kind of data and is otherwise left null, which the two Contains properties report.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    internal class FxRateRequest
    {
        public readonly TimeSalesRequest DateTimeTimeSalesRequest;
        public readonly TimeSalesRequest FxRateTimeSalesRequest;

        public readonly RTRequest RealTimeRequest;

        public FxRateRequest(IntradayRequest ir, string fxRateTicker, TimeZoneWrapper timezone)
        {
            Contract.Requires(ir != null);
            Contract.Requires(!string.IsNullOrEmpty(fxRateTicker));
            Contract.Requires(timezone != null);

            if (ir.NeedsTimeSalesRequest)
            {
                DateTimeTimeSalesRequest = IntradayFetcherHelper.GenerateTimeSalesRequest(
                    fxRateTicker, timezone, ir.Frequency, "LAST_DATE_TIME_1", ir.StartTime, ir.EndTime);
                FxRateTimeSalesRequest = IntradayFetcherHelper.GenerateTimeSalesRequest(
                    fxRateTicker, timezone, ir.Frequency, "LAST_1", ir.StartTime, ir.EndTime);
            }

            if (ir.NeedsRealTimeRequest)
            {
                RealTimeRequest = new RTRequest(fxRateTicker, new HashSet<string>
                {
                    "LAST_1",
                    "LAST_DATE_TIME_1"
                });
            }
        }

        /// <summary>
        /// Both requests must be present, because the converter reads both responses and pairs
        /// times with rates.
        /// </summary>
        public bool ContainsValidTimeSalesRequests
        {
            get
            {
                return DateTimeTimeSalesRequest != null
                    && FxRateTimeSalesRequest != null;
            }
        }

        public bool ContainsValidRealTimeRequest
        {
            get
            {
                return RealTimeRequest != null;
            }
        }
    }
}
