/*
 * Converts intraday field values into another currency by multiplying each point by the fx rate in
 * effect at its time. Rates come from time-sales requests injected into an InternalExecutionGroup,
 * from a real-time subscription that appends later rates, and from at most one extra blocking
 * time-sales fetch for earlier times. All of these rates are held in an FxRateResponse that is
 * shared with the subscription callback. Fields flagged for previous-close conversion go to a
 * PreviousCloseFxRateConverter instead. Callers inject requests into a group, extract from that
 * same group and then convert; disposing cancels the subscription.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    using ICS.Extensions.DateTimeExtensions;

    using Utilities;

    using RealTime;

    using BelreVo.Interop.EvdaRex;

    internal sealed class FxRateConverter : IDisposable
    {
        private readonly string _fxRateTicker;
        private readonly TimeZoneWrapper _timeZone;

        private readonly IntradayFrequency _frequency;
        private readonly FxRateRequest _request;
        private readonly FxRateResponse _response;

        private readonly IRTDataFetcher _realTimeFetcher;
        private readonly ITimeSalesFetcher _timeSalesFetcher;

        /// <summary>
        /// Tag of the real-time subscription, written by AddRequest; zero means no subscription was
        /// made, which CancelRealTimeSubscriptions relies on.
        /// </summary>
        private int _tag;
        /// <summary>
        /// Limits the backfill fetch to one completed run per converter.
        /// </summary>
        private bool _additionalFxRateRequested;
        private readonly PreviousCloseFxRateConverter _prevCloseConverter;

        private const string GbxGbp = "GBXGBP-FX1";
        private const string GbpGbx = "GBPGBX-FX1";

        private bool _disposed;

        public FxRateConverter(
            IRTDataFetcher rtFetcher,
            ITimeSalesFetcher tsFetcher,
            IntradayRequest intradayRequest,
            string fxRateTicker,
            TimeZoneWrapper timezone)
        {
            Contract.Requires(rtFetcher != null);
            Contract.Requires(tsFetcher != null);
            Contract.Requires(intradayRequest != null);
            Contract.Requires(!string.IsNullOrEmpty(fxRateTicker));
            Contract.Requires(timezone != null);

            _request = new FxRateRequest(intradayRequest, fxRateTicker, timezone);
            _response = new FxRateResponse();

            _realTimeFetcher = rtFetcher;
            _timeSalesFetcher = tsFetcher;

            _frequency = intradayRequest.Frequency;
            _fxRateTicker = fxRateTicker;
            _timeZone = timezone;

            _additionalFxRateRequested = false;
            _prevCloseConverter = new PreviousCloseFxRateConverter(intradayRequest, fxRateTicker);

            // GBX/GBP pairs use a fixed factor of 0.01 or 100, stored as one rate dated 1900-01-01
            // so that it precedes any data point. Clearing _request turns off all time-sales and
            // real-time fetching for the rate.
            if (_fxRateTicker == GbxGbp || _fxRateTicker == GbpGbx)
            {
                double conversionRate = _fxRateTicker == GbxGbp ? 0.01 : 100;
                _response.AppendRealTimeDataToTheEnd(new[]
                {
                    new DateTimeFieldDataPair(
                        ResultData<DateTime>.Create(new DateTime(1900, 1, 1), createdNewBin: false, isOffHour: false),
                        ResultData.Create(conversionRate, createdNewBin: false, isOffHour: false))
                });

                _request = null;
                _prevCloseConverter.SetPrevCloseFxRate(conversionRate);
            }
        }

        /// <summary>
        /// Injects the fx rate requests.
        /// </summary>
        /// <remarks> This method does not check whether the given sets are valid against the request. This should be checked beforehand.</remarks>
        /// <param name="ieg">The ieg.</param>
        public void InjectFxRateRequests(InternalExecutionGroup ieg)
        {
            Contract.Requires(ieg != null);

            TimeSalesGroup tsg = ieg.TimeSalesGroup;
            SnapshotGroup sg = ieg.SnapshotGroup;

            // The date-time and rate requests are added only when the request holds both of them;
            // the previous-close snapshot request is injected regardless.
            foreach (var request in GetFxRateTimeSalesRequests())
            {
                tsg.AddRequest(request);
            }

            _prevCloseConverter.InjectFxRateRequest(sg);
        }

        private IEnumerable<TimeSalesRequest> GetFxRateTimeSalesRequests()
        {
            var requests = new List<TimeSalesRequest>();
            if (_request == null)
            {
                return requests;
            }

            if (!_request.ContainsValidTimeSalesRequests)
            {
                return requests;
            }

            requests.Add(_request.DateTimeTimeSalesRequest);
            requests.Add(_request.FxRateTimeSalesRequest);

            return requests;
        }

        /// <summary>
        /// Must run on the same group the requests were injected into, because responses are looked
        /// up by those request objects. Time-sales results replace the stored rates, and the
        /// real-time subscription then appends newer ones.
        /// </summary>
        public void ExtractFxRateResponsesAndAddRealTimeSubscription(InternalExecutionGroup ieg)
        {
            Contract.Requires(ieg != null);

            if (_request == null)
            {
                return;
            }

            _prevCloseConverter.ExtractRxRate(ieg.SnapshotGroup);

            if (_request.ContainsValidTimeSalesRequests)
            {
                IEnumerable<ResultData> dateTimeFields =
                    ieg.TimeSalesGroup.GetResponse(_request.DateTimeTimeSalesRequest).ResponseData;
                IEnumerable<ResultData> fxRates =
                    ieg.TimeSalesGroup.GetResponse(_request.FxRateTimeSalesRequest).ResponseData;
                IEnumerable<DateTimeFieldDataPair> fxRateInformation =
                    IntradayFetcherHelper.GenerateDataPairList(dateTimeFields, fxRates);

                _response.SetFxRateData(fxRateInformation);
            }

            if (_request.ContainsValidRealTimeRequest)
            {
                // The callback drops failed or empty updates and appends the rest after the last
                // stored rate, so an update timed before that rate is ignored.
                _realTimeFetcher.AddRequest(_request.RealTimeRequest, (result, onCompelete) =>
                    {
                        if (result.Error || !result.Any())
                        {
                            return;
                        }

                        IEnumerable<ResultData<DateTime>> dateTimeFields = result.GetResultsOf<DateTime>("LAST_DATE_TIME_1");
                        IEnumerable<ResultData> fxRates = result.GetResultsOf("LAST_1");
                        IEnumerable<DateTimeFieldDataPair> fxRateInformation =
                            IntradayFetcherHelper.GenerateDataPairList(dateTimeFields, fxRates);

                        _response.AppendRealTimeDataToTheEnd(fxRateInformation);
                    }, out _tag);
            }
        }

        public void CancelRealTimeSubscriptions()
        {
            if (_tag > 0)
            {
                _realTimeFetcher.CancelRequest(_tag);
            }
        }

        public IEnumerable<DateTimeFieldDataPair> ConvertCurrency(
            string field,
            IEnumerable<DateTimeFieldDataPair> data)
        {
            var fieldInformation = Fetcher_Globals.GetFieldMetaInfo(field);
            // Fields flagged in the meta info use the previous-close rate instead of the
            // time-matched rate series.
            if (fieldInformation.IntradayMetaInfo.NeedPreviousCloseCurrencyConversion)
            {
                return _prevCloseConverter.ConvertCurrency(data);
            }
            return ConvertCurrency(data);
        }

        /// <summary>
        /// Converts the currency of the data.
        /// </summary>
        /// <param name="data">The data.</param>
        private IEnumerable<DateTimeFieldDataPair> ConvertCurrency(IEnumerable<DateTimeFieldDataPair> data)
        {
            Contract.Requires(data != null);
            Contract.Ensures(Contract.Result<IEnumerable<DateTimeFieldDataPair>>() != null);
            Contract.Ensures(Contract.Result<IEnumerable<DateTimeFieldDataPair>>().All(
                element => element.DateTime.Value == NA.Val
                    || element.DateTime.CreatedNewBin == false));
            Contract.Ensures(Contract.Result<IEnumerable<DateTimeFieldDataPair>>().All(
                element => element.FieldData == null
                    || element.FieldData.Value == null
                    || element.FieldData.CreatedNewBin == false));

            var data2 = new List<DateTimeFieldDataPair>();
            // If no data point has a date, the result is an empty list rather than NA copies of
            // the input.
            DateTimeFieldDataPair first =
                data.FirstOrDefault(x => x.DateTime.Value != NA.Val);
            if (first == null)
            {
                return data2;
            }

            LinkedList<DateTimeFieldDataPair> fxRateDataList = _response.GetFxRateData();
            DateTime firstDateTime = first.DateTime.Value;
            // Backfills when there are no rates or when the earliest rate is later than the first
            // data point. The backfill asks for the span from that point up to the earliest rate,
            // or up to the current UTC time when there are no rates.
            if (!fxRateDataList.Any() || DateTime.Compare(fxRateDataList.First().DateTime.Value, firstDateTime) > 0)
            {
                DateTime begin = fxRateDataList.Any() ? fxRateDataList.First().DateTime.Value : DateTime.UtcNow;
                IEnumerable<DateTimeFieldDataPair> additionalFxRateData =
                    RequestAdditionalTimeSalesFxRates(firstDateTime, begin);
                _response.MergeAdditionalFxRateDataToBeginning(additionalFxRateData);
                fxRateDataList = _response.GetFxRateData();
            }

            // If there are still no rates, every value becomes NA of its own type and the times
            // are kept.
            if (!fxRateDataList.Any())
            {
                foreach (DateTimeFieldDataPair dataPair in data)
                {
                    data2.Add(new DateTimeFieldDataPair(
                        dataPair.DateTime,
                        ResultData.Create(
                            NaConvert.ChangeType(NA.Val, dataPair.FieldData.Value.GetType()),
                            createdNewBin: false,
                            isOffHour: false)));
                }

                return data2;
            }

            // This is one forward pass in which node only moves ahead, so data must be in
            // ascending time order. Each point takes the latest rate at or before its time. With
            // rates 10:00=1.1 and 10:05=1.2, a point at 09:58 becomes NA, 50 at 10:03 becomes 55,
            // and 50 at 10:07 becomes 60.
            LinkedListNode<DateTimeFieldDataPair> node = fxRateDataList.First;
            foreach (DateTimeFieldDataPair dataPair in data)
            {
                ResultData<DateTime> dateTime = dataPair.DateTime;
                ResultData<DateTime> firstFxRateDateTime = node.Value.DateTime;
                if (dateTime.Value < firstFxRateDateTime.Value)
                {
                    data2.Add(new DateTimeFieldDataPair(
                        dateTime,
                        dataPair.FieldData.With(
                            NaConvert.ChangeType(NA.Val, dataPair.FieldData.Value.GetType()))));
                    continue;
                }

                if (dateTime.Value >= firstFxRateDateTime.Value)
                {
                    LinkedListNode<DateTimeFieldDataPair> nextNode = node.Next;
                    while (nextNode != null && dateTime.Value >= nextNode.Value.DateTime.Value)
                    {
                        node = nextNode;
                        nextNode = node.Next;
                    }

                    var fxRate = node.Value.FieldData.ValueAs<double>();
                    var fieldData = dataPair.FieldData.ValueAs<double>();
                    // NA on either side gives NA instead of a product.
                    var value = fieldData == NA.Val || fxRate == NA.Val ? NA.Val : fieldData * fxRate; 
                    data2.Add(new DateTimeFieldDataPair(dateTime, dataPair.FieldData.With(value)));
                }
            }

            return data2;
        }

        private IEnumerable<DateTimeFieldDataPair> RequestAdditionalTimeSalesFxRates(
            DateTime firstDateTime,
            DateTime lastDateTime)
        {
            // Runs once per converter. The flag is set only after the fetch returns, so an
            // exception from the wait leaves a later retry possible.
            if (_additionalFxRateRequested)
            {
                return Enumerable.Empty<DateTimeFieldDataPair>();
            }

            if (firstDateTime >= lastDateTime)
            {
                return Enumerable.Empty<DateTimeFieldDataPair>();
            }
            // Widens the window 5 minutes back and 1 minute forward, so 09:30:20 to 10:00:00
            // becomes 09:25:20 to 10:01:00; an NA result from either shift abandons the fetch.
            DateTime firstMinus5Min = firstDateTime.NaAwareSubtract(TimeSpan.FromMinutes(5));
            DateTime lastPlus1Min = lastDateTime.NaAwareAdd(TimeSpan.FromMinutes(1));
            if (firstMinus5Min == NA.Val || lastPlus1Min == NA.Val)
            {
                return Enumerable.Empty<DateTimeFieldDataPair>();
            }

            var startTime = TimeSalesDateTime.FromDateTime(
                firstMinus5Min.Year,
                firstMinus5Min.Month,
                firstMinus5Min.Day,
                firstMinus5Min.Hour,
                firstMinus5Min.Minute,
                firstMinus5Min.Second);
            var endTime = TimeSalesDateTime.FromDateTime(
                lastPlus1Min.Year,
                lastPlus1Min.Month,
                lastPlus1Min.Day,
                lastPlus1Min.Hour,
                lastPlus1Min.Minute,
                lastPlus1Min.Second);

            var frequency = this._frequency;
            // Units ordered below Minute are raised to a one-minute frequency for this fetch.
            if (_frequency.Unit < IntradayFrequencyUnit.Minute)
            {
                frequency = new IntradayFrequency(
                    IntradayFrequencyUnit.Minute,
                    1);
            }

            // A separate group is built and waited on synchronously, so ConvertCurrency blocks
            // until the fetch ends; times are taken from LAST_DATE_TSTAMP rather than
            // LAST_DATE_TIME_1.
            var tsg = new TimeSalesGroup();
            TimeSalesRequest dateTimeRequest =
                new TimeSalesRequest(_fxRateTicker, _timeZone, frequency, "LAST_DATE_TSTAMP", startTime, endTime);
            TimeSalesRequest fxRateRequest =
                new TimeSalesRequest(_fxRateTicker, _timeZone, frequency, "LAST_1", startTime, endTime);
            tsg.AddRequest(dateTimeRequest);
            tsg.AddRequest(fxRateRequest);

            _timeSalesFetcher.ExecuteAsync(tsg).Wait();
            _additionalFxRateRequested = true;

            return IntradayFetcherHelper.GenerateDataPairList(
                tsg.GetResponse(dateTimeRequest).ResponseData,
                tsg.GetResponse(fxRateRequest).ResponseData);
        }

        /// <summary>
        /// Drops stored rates that are no longer needed for data at or after dt, keeping the rate
        /// that is in effect at dt.
        /// </summary>
        public void RemoveUnnecessaryFxRates(DateTime dt)
        {
            Contract.Requires(dt != null);

            _response.RemoveUnnecessaryData(dt);
        }

        /// <summary>
        /// Cancels the subscription on the first call; later calls do nothing.
        /// </summary>
        public void Dispose()
        {
            if (!_disposed)
            {
                CancelRealTimeSubscriptions();
                _disposed = true;
            }
        }
    }
}
