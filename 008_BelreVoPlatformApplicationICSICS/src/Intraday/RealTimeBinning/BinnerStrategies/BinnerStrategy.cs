using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies
{
    /// <summary>
    /// Groups time-ordered points into fixed buckets and lets subclasses merge each bucket.
    /// _currentBin carries the open bucket across calls.
    /// </summary>
    internal abstract class BinnerStrategy : IBinner
    {

        private DateTimeFieldDataPair _currentBin;
        protected readonly IntradayFrequency BinSize;
        protected abstract DateTimeFieldDataPair BinDataCore(DateTimeFieldDataPair currentBin, IList<DateTimeFieldDataPair> data);

        protected BinnerStrategy(DateTimeFieldDataPair currentBin, IntradayFrequency binSize)
        {
            Contract.Requires(binSize != null);
            _currentBin = currentBin;
            BinSize = binSize;
        }


        public IList<DateTimeFieldDataPair> BinData(bool alreadyBinnedForColapse,
            IList<DateTimeFieldDataPair> dataToBin, IList<DateTimeFieldDataPair> closePrice)
        {
            Contract.Requires(dataToBin != null);
            Contract.Requires(closePrice != null);
            Contract.Ensures(Contract.Result<IEnumerable<DateTimeFieldDataPair>>() != null);
            var result = new List<DateTimeFieldDataPair>();
            
            // For colapse, this date is already rounded, just extract valid data and create json
            if (alreadyBinnedForColapse)
            {
                // Pre-rounded input passes through unchanged except that NA times are dropped;
                // only the last bucket is remembered for the next call.
                result = dataToBin.Where(x => x.DateTime.Value != NA.Val).ToList();
                if (result.Count > 0)
                {
                    var binMatch = result[result.Count - 1]; // Last bucket needed for current Bin
                    _currentBin = new DateTimeFieldDataPair(
                       binMatch.DateTime.With(createdNewBin: false),
                       binMatch.FieldData.With(createdNewBin: false));// This bin would exist even without colapsing, so that it can be used in aggregation algorithm
                }

                return result;
            }

            #region Regular bining process
            var firstNonEmptyBin
                = dataToBin.FirstOrDefault(x => x.DateTime.Value != NA.Val); // First bucket with data
            if (firstNonEmptyBin == null)
            {
                return result;
            }

            // First call: the open bucket is aligned to the nearest bucket of the first timed
            // point and starts with an NA value.
            if (_currentBin.DateTime.Value == NA.Val)
            {
                var nearestBucketTime = BinnerHelpers.GetNearestBucketDateTime(firstNonEmptyBin.DateTime.Value,
                    BinSize); // Get closest bucket for a time
                _currentBin = new DateTimeFieldDataPair(
                   firstNonEmptyBin.DateTime.With(nearestBucketTime, createdNewBin: true),
                    ResultData.Create(NA.NAFromT<double>(), createdNewBin: true));// here logic is to start from the first non-empty bucket, and create buckets (based on binsize) untill we get the to date of rtdata.. will repeat as many as nec buckets and fill with NAFromT noBin.prevbin..imp:does not take closed price..or at least it does not pass it to data packets, therfore not used in bucket algorithm

            }

            var currentBinFromDate = _currentBin.DateTime.Value;
            var currentBinToDate =
                BinnerHelpers.GenerateNextBucket(_currentBin.DateTime.Value, BinSize);

            var currentBin = _currentBin;
            var subSet = new List<DateTimeFieldDataPair>();
            foreach (var val in dataToBin)
            {
                if (val.DateTime.Value == NA.Val)
                {
                    continue;
                }

                var valDateTime = val.DateTime.Value;

                // Points earlier than the open bucket are dropped, so input must be time-ordered.
                if (valDateTime < currentBinFromDate)
                {
                    continue;
                }
                if (valDateTime >= currentBinFromDate
                    && valDateTime < currentBinToDate)
                {
                    subSet.Add(val);
                    continue;
                }

                if (subSet.Any())
                {
                    // Merges into _currentBin, the bucket start, not the running result.
                    currentBin = BinDataCore(_currentBin, subSet);
                    result.Add(currentBin);
                    // A new list is made instead of Clear because a merge may keep a reference to
                    // the old one.
                    subSet = new List<DateTimeFieldDataPair>();// DO NOT USE Clear as this list still being referenced by GenBin
                }


                // Steps one bucket at a time until the point fits; gaps emit no buckets here, only
                // an NA start for the bucket the point falls in.
                while (valDateTime >= currentBinToDate)
                {
                    currentBinFromDate = currentBinToDate;
                    currentBinToDate = BinnerHelpers.GenerateNextBucket(currentBinFromDate, BinSize);
                    _currentBin = new DateTimeFieldDataPair(
                        val.DateTime.With(currentBinFromDate, createdNewBin: true),
                        val.FieldData.With(NA.NAFromT<double>(), createdNewBin: true));// This bin would exist even without colapsing, so that it can be used in aggregation algorithm. or, in the case of large periods passing without any row (say overnight), it is the empty bin gene as many procedure BinnerHelpers.GenerateNextBucket
                }

                subSet.Add(val);
            }

            if (subSet.Any())
            {
                currentBin = BinDataCore(_currentBin, subSet);
                result.Add(currentBin);
            }

            // Remembered with the created flag cleared so the next call treats it as an existing
            // bucket. When no bucket was closed this call it is the unchanged open bucket.
            _currentBin = new DateTimeFieldDataPair(
                currentBin.DateTime.With(createdNewBin: false),
                currentBin.FieldData.With(createdNewBin: false));// This bin would exist even without colapsing, so that it can be used in aggregation algorithm
            #endregion

            return result;
        }
        
    }
}
