/*
 * Keeps one binning collection per intraday request and applies it to real-time and time-and-sales
 * results. AddRequest registers a request and RemoveRequest drops it; both Bin methods route
 * through PopulateWithBinedResult and differ only in field name, data source and fromTimeSales
 * flag. A request with no registered collection, including every AllTicks request, has each field
 * copied through unbinned. The lock guards only the dictionary, and binning runs after the lookup
 * has released it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning
{
    sealed class BinnerCollectionManager
    {
        private readonly object _allBinnersLock;
        private readonly Dictionary<IntradayRequest, BinnerCollection> _allBinners;
        public BinnerCollectionManager()
        {
            _allBinnersLock = new object();
            _allBinners = new Dictionary<IntradayRequest, BinnerCollection>();
        }

        public void AddRequest(IntradayRequest ir, TimeZoneWrapper timezone)
        {
            Contract.Requires(ir != null);

            // Tick-by-tick requests are never registered, so PopulateWithBinedResult later passes
            // their data through unchanged.
            if (ir.Frequency.Unit == IntradayFrequencyUnit.AllTicks)
            {
                return;
            }

            lock (_allBinnersLock)
            {
                // Adding an equal request again keeps the first collection, whatever time zone the
                // second call passes.
                if (_allBinners.ContainsKey(ir))
                {
                    return;
                }
                // Every field starts from an NA date and NA value pair; ToDictionary throws if
                // ir.Fields lists the same field twice.
                var dataPair = ir.Fields.ToDictionary(x => x, x => new DateTimeFieldDataPair(ResultData<DateTime>.NaData,ResultData.NaData));
                BinnerCollection bc = new BinnerCollection(ir.Frequency, dataPair, timezone, ir.FillEmptyBins);
                _allBinners.Add(ir, bc);
            }
        }

        public void RemoveRequest(IntradayRequest ir)
        {
            Contract.Requires(ir != null);

            lock (_allBinnersLock)
            {
                _allBinners.Remove(ir);
            }
        }

        public RTResult BinRealTimeResult(IntradayRequest ir, RTResult originalResult)
        {
            Contract.Requires(ir != null);
            Contract.Requires(originalResult != null);

            // Errored or empty results are returned as the same object, not rebuilt.
            if (originalResult.Error || !originalResult.Any())
            {
                return originalResult;
            }

            RTResult binnedResult = new RTResult(new Dictionary<FIDS, IEnumerable<ResultData>>(), false, originalResult.ContainsSnapshotMessageResults);

            PopulateWithBinedResult(false, ir,
                (x, y) => binnedResult.SetResult(x.RealTimeField, y),
                x => originalResult.GetResultsOf(x.RealTimeField));
            return binnedResult;
        }

        public IntradayResponse BinTimeSalesResult(IntradayRequest ir, IntradayResponse irs)
        {
            Contract.Requires(ir != null);
            Contract.Requires(irs != null);

            IntradayResponse ires = new IntradayResponse();

            PopulateWithBinedResult(true, ir,
                (x, y) => ires.SetResponse(x.TimeSalesField, y),
                x => irs.GetResult(x.TimeSalesField));

            return ires;

        }

        private void PopulateWithBinedResult(bool fromTimeSales, IntradayRequest ir, Action<IntradayFieldInfo, IEnumerable<ResultData>> setBinedData, Func<IntradayFieldInfo, IEnumerable<ResultData>> getOriginalData)
        {
            Contract.Requires(ir != null);
            Contract.Requires(setBinedData != null);
            Contract.Requires(getOriginalData != null);


            BinnerCollection binnerCollection;
            bool res;
            lock (_allBinnersLock)
            {
                res = _allBinners.TryGetValue(ir, out binnerCollection);
            }
            if (!res)
            {
                foreach (IntradayFieldInfo ifi in ir.Fields)
                {
                    setBinedData(ifi, getOriginalData(ifi));
                }
            }
            else
            {
                // The price column is binned first: it is paired with the timestamps and run
                // through the date-time field's binners with an empty closed-price list. This
                // needs the date-time field among the request's fields at AddRequest, or BinData
                // throws.
                var closedPricesResults = getOriginalData(IntradayFieldInfo.IntradayPriceFieldInfo);
                var dateTimeResults = getOriginalData(IntradayFieldInfo.IntradayDateTimeFieldInfo);
                IList<DateTimeFieldDataPair> closedPrices = IntradayFetcherHelper.GenerateDataPairList(dateTimeResults, closedPricesResults).ToList();
                closedPrices = binnerCollection.BinData(fromTimeSales, IntradayFieldInfo.IntradayDateTimeFieldInfo, closedPrices, new List<DateTimeFieldDataPair>());

                // The binned price pairs supply both the new timestamp column and the new price
                // column, so these two have the same length.
                setBinedData(IntradayFieldInfo.IntradayDateTimeFieldInfo, closedPrices.Select(x => x.DateTime));
                setBinedData(IntradayFieldInfo.IntradayPriceFieldInfo, closedPrices.Select(x => x.FieldData));

                foreach (IntradayFieldInfo ifi in ir.Fields)
                {
                    // Both columns are already set above and are skipped here even if the request
                    // lists them.
                    if (ifi.Equals(IntradayFieldInfo.IntradayPriceFieldInfo) || ifi.Equals(IntradayFieldInfo.IntradayDateTimeFieldInfo))
                    {
                        continue;
                    }

                    var fieldResult = getOriginalData(ifi);
                    // Other fields are paired with the unbinned timestamps, then binned with the
                    // binned closed prices passed as their closePrice list.
                    IList<DateTimeFieldDataPair> lip = IntradayFetcherHelper.GenerateDataPairList(dateTimeResults, fieldResult).ToList();
                    lip = binnerCollection.BinData(fromTimeSales, ifi, lip, closedPrices);

                    setBinedData(ifi, lip.Select(x => x.FieldData));
                }
            }
        }
    }
}
