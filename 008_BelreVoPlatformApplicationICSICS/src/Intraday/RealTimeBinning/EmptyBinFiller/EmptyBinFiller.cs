/*
 * Passes binned data through and inserts filler bins for every bucket step missing between two
 * consecutive bins on the same local day. A subclass supplies the filler value through
 * GetEmptyBinFieldData. That value is built from the previous bin's data and, when
 * needsClosedPrice is set, from the most recent close price at or before it. _currentBin carries
 * the last bin across BinData calls, so a gap that spans two calls still gets filled. The
 * close-price enumerator only moves forward within a call.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.EmptyBinFiller
{
    internal abstract class EmptyBinFiller : IBinner
    {

        /// <summary>
        /// When true, the previous bin basis and the close-price argument both come from the
        /// close-price series instead of the data alone.
        /// </summary>
        private readonly bool _needsClosedPrice;


        private readonly IntradayFrequency _binSize;
        private readonly TimeZoneWrapper _timeZone;
        /// <summary>
        /// Starts with an NA time, and GenerateAllBinsBetweenToDateTime returns nothing for an NA
        /// begin. So no fillers are made before the very first bin.
        /// </summary>
        private DateTimeFieldDataPair _currentBin;
        protected abstract ResultData GetEmptyBinFieldData(ResultData lastBinFieldData, ResultData lastClosedPriceData);

        protected EmptyBinFiller(IntradayFrequency binSize,
            TimeZoneWrapper timezone,
            bool needsClosedPrice)
        {
            Contract.Requires(binSize != null);
            Contract.Requires(timezone != null);

            _binSize = binSize;
            _timeZone = timezone;
            _needsClosedPrice = needsClosedPrice;
            _currentBin = new DateTimeFieldDataPair(ResultData<DateTime>.NaData, ResultData.NaData);// BinData is executed again and again. Each call cosumes a different data in order to add later the default empty values
        }

        public IList<DateTimeFieldDataPair> BinData(
           bool alreadyBinnedForColapse, IList<DateTimeFieldDataPair> dataToBin,
            IList<DateTimeFieldDataPair> closedPrice)
        {
            Contract.Requires(dataToBin != null);
            Contract.Requires(closedPrice != null);
            Contract.Ensures(Contract.Result<IEnumerable<DateTimeFieldDataPair>>() != null);

            var result = new List<DateTimeFieldDataPair>();
            var closePriceEnumerator = closedPrice.GetEnumerator();//can assume it nevers return empty, see GetAtlasIntradayData
            // Positions the enumerator on the first close price. GetMostRecentClosedPrice only
            // moves forward, so closedPrice is consumed in ascending time order alongside
            // dataToBin.
            closePriceEnumerator.MoveNext();


            foreach (var newBin in dataToBin)
            {
                var allBinnedBuckets = GenerateAllBinsBetweenToDateTime(_currentBin.DateTime.Value, newBin.DateTime.Value);

                if (allBinnedBuckets.Any())
                {
                    // The lookup uses _currentBin, the bin before the gap, so it yields the latest
                    // close price at or before the gap's start.
                    var binClosePrice = _needsClosedPrice
                        ? GetMostRecentClosedPrice(closePriceEnumerator, _currentBin)
                        : new DateTimeFieldDataPair(ResultData<DateTime>.NaData, ResultData.NaData);

                    // Computed once per gap, so all fillers in one gap share the same value.
                    var binData = GetEmptyBinFieldData(_currentBin.FieldData, binClosePrice.FieldData);

                    // Each filler takes its time from the generated bucket and its other DateTime
                    // properties from newBin, and both parts are flagged as created bins.
                    result.AddRange(allBinnedBuckets.Select(x =>
                        new DateTimeFieldDataPair(
                            newBin.DateTime.With(x, createdNewBin: true),
                            binData.With(createdNewBin: true))));
                }

                // With close prices, the next gap's start time and basis become the latest close
                // price at or before newBin, or newBin itself when there is none.
                _currentBin = _needsClosedPrice
                    ? GetMostRecentClosedPrice(closePriceEnumerator, newBin)
                    : newBin;

                // The real bin is added after its fillers, so the output stays in time order.
                result.Add(newBin);
            }

            closePriceEnumerator.Reset();
            
            return result;
        }

        /// <summary>
        /// Generates the buckets that are located between begin and end
        /// where none of the returned buckets are equal to begin nor equal to end
        /// Ex:
        /// Begin = "1-3 9:00"
        /// End = "1-3 9:35"
        /// return	"1-3 9:05"
        ///			"1-3 9:10"
        ///			"1-3 9:15"
        ///			"1-3 9:20"
        ///			"1-3 9:25"
        ///			"1-3 9:30"
        /// </summary>
        private IList<DateTime> GenerateAllBinsBetweenToDateTime(DateTime begin, DateTime end)
        {
            var result = new List<DateTime>();

            // The NA start of the very first call is handled here.
            if (begin == NA.Val)
            {
                return result;
            }

            // 2017-06-05: Fix Exception "Range argument is empty" that occurs when 'TimeZoneWrapper.UnknownTimeZone' is passed
            var gmtOffset = _timeZone.Equals(TimeZoneWrapper.UnknownTimeZone) ?
                           TimeSpan.FromMilliseconds(0) : _timeZone.GmtOffset;
            
            // Both ends are converted to local time only to compare calendar dates. A gap across a
            // day boundary, such as 16:55 one day to 9:30 the next, gets no fillers.
            var beginLocal = Fetcher_Globals.ConvertFromUtc(begin, gmtOffset);
            var endLocal = Fetcher_Globals.ConvertFromUtc(end, gmtOffset);

            if (!beginLocal.Date.Equals(endLocal.Date))
            {
                return result;
            }

            // Stepping runs on the UTC values. The strict comparison excludes end, and begin is
            // skipped because the first step is already one bucket past it.
            var next = BinnerHelpers.GenerateNextBucket(begin, _binSize);
            while (next < end)
            {
                result.Add(next);
                next = BinnerHelpers.GenerateNextBucket(next, _binSize);
            }
            return result;
        }

        /// <summary>
        /// Gets the closest close price not in the future of current
        /// </summary>
        private DateTimeFieldDataPair GetMostRecentClosedPrice(IEnumerator<DateTimeFieldDataPair> iter,
            DateTimeFieldDataPair current)
        {
            Contract.Requires(iter != null);
            Contract.Requires(current != null);
            Contract.Requires(current.DateTime.Value != NA.Val);
            Contract.Ensures(Contract.Result<DateTimeFieldDataPair>() != null);

            DateTimeFieldDataPair result = null;
            // Walks forward while the close price is not later than current, and stops on the
            // first later one, which stays Current for the next call. For example, with close
            // prices 9:00, 9:10 and 9:20 and a current time of 9:15, this returns 9:10 and leaves
            // the enumerator on 9:20.
            while (iter.Current != null
                && iter.Current.DateTime.Value <= current.DateTime.Value)
            {
                result = iter.Current;
                iter.MoveNext();
            }

            // When no close price is at or before current, current itself is returned.
            return result ?? current;
        }

    }
}
