/*
 * Multiplies intraday field values by a previous-close FX rate. The constructor builds a
 * PREV_CLOSE snapshot request for the FX ticker only when at least one requested field's meta info
 * asks for previous-close currency conversion. The expected order of calls is: construct, then
 * InjectFxRateRequest into a SnapshotGroup, then fetch that group, then ExtractRxRate from the
 * responses, then ConvertCurrency. SetPrevCloseFxRate can supply the rate directly instead.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion
{
    internal sealed class PreviousCloseFxRateConverter
    {
        /// <summary>
        /// Null when no field needs conversion, which makes injecting and extracting no-ops.
        /// </summary>
        private readonly RTSnapshotRequest _prevCloseFxRateRequest;
        private double _prevCloseFxRate;

        public PreviousCloseFxRateConverter(IntradayRequest ir, string fxRateTicker)
        {
            Contract.Requires(ir != null);
            Contract.Requires(fxRateTicker != null);

            if (ir.Fields.Any(x => Fetcher_Globals.GetFieldMetaInfo(x.TimeSalesField).IntradayMetaInfo.NeedPreviousCloseCurrencyConversion))
            {
                _prevCloseFxRateRequest = new RTSnapshotRequest(new RTRequest(fxRateTicker, new HashSet<string> { "PREV_CLOSE" }));
            }
            // Starts as NA, so ConvertCurrency yields NA for every value until a rate is extracted
            // or set.
            _prevCloseFxRate = NA.Val;
        }

        public void InjectFxRateRequest(SnapshotGroup ssGroup)
        {
            Contract.Requires(ssGroup != null);

            if (_prevCloseFxRateRequest != null)
            {
                ssGroup.AddRequest(_prevCloseFxRateRequest);
            }
        }

        public void ExtractRxRate(SnapshotGroup responses)
        {
            Contract.Requires(responses != null);

            if (_prevCloseFxRateRequest == null)
            {
                return;
            }
            var rateResponse = responses.GetResponseByRequestOrDefault(_prevCloseFxRateRequest);
            // A missing, errored or empty response leaves the stored rate unchanged.
            if ((rateResponse != null) && !rateResponse.Error && rateResponse.Any())
            {
                var results = rateResponse.GetResultsOf("PREV_CLOSE");
                if (results.Any())
                {
                    // If several PREV_CLOSE results come back, the last one wins.
                    _prevCloseFxRate = results.Last().ValueAs<double>();
                }
            }
        }

        public void SetPrevCloseFxRate(double rate)
        {
            _prevCloseFxRate = rate;
        }

        public IEnumerable<DateTimeFieldDataPair> ConvertCurrency(IEnumerable<DateTimeFieldDataPair> data)
        {
            Contract.Requires(data != null);

            // The branch is chosen when this method is called, but the multiplying lambda reads
            // the field only when the sequence is enumerated. For example, with a rate of 1.25, a
            // value of 80 becomes 100 and an NA value stays NA.
            return _prevCloseFxRate == NA.Val
                ? data.Select(x => new DateTimeFieldDataPair(x.DateTime, x.FieldData.With(NA.NAFromT<double>())))
                : data.Select(
                    x => new DateTimeFieldDataPair(
                            x.DateTime,
                            x.FieldData.With(
                                x.FieldData.ValueAs<double>() == NA.Val ? NA.NAFromT<double>() : x.FieldData.ValueAs<double>() * _prevCloseFxRate)));
        }
        
    }
}
