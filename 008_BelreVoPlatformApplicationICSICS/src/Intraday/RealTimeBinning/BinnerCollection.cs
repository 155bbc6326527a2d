/*
 * Gives each requested field its own chain of binning stages, chosen once at construction from the
 * field's BinStrategy. The chain starts with the matching strategy object and, when empty bins are
 * to be filled, ends with a filler picked for that strategy. BinData pushes the data through the
 * chain in that order, handing each stage's output to the next and the same closed-price list to
 * every stage. The dictionary is only written in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.EmptyBinFiller;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning
{
    sealed class BinnerCollection
    {
        /// <summary>
        /// Each value is an ordered list of one or two stages, and BinData applies them in exactly
        /// this order.
        /// </summary>
        private readonly Dictionary<IntradayFieldInfo, IEnumerable<IBinner>> _allFieldBinners;

        public BinnerCollection(IntradayFrequency binSize, Dictionary<IntradayFieldInfo, DateTimeFieldDataPair> fieldBinInfos, TimeZoneWrapper timezone, bool fillEmptyBins)
        {
            Contract.Requires(binSize != null);
            Contract.Requires(fieldBinInfos != null);
            Contract.Requires(timezone != null);

            _allFieldBinners = new Dictionary<IntradayFieldInfo, IEnumerable<IBinner>>();

            // Each field's entry in fieldBinInfos is the starting date-time and value pair its
            // strategy is created with.
            foreach (var startData in fieldBinInfos)
            {
                if (!_allFieldBinners.ContainsKey(startData.Key))
                {
                    DateTimeFieldDataPair dataPair = startData.Value;
                    IntradayFieldInfo fieldInfo = startData.Key;

                    List<IBinner> lb = new List<IBinner>();

                    BinnerStrategy binnerStrategy;
                    switch (fieldInfo.BinStrategy)
                    {
                        case BinStrategy.Max:
                            binnerStrategy = new MaxBinner(dataPair, binSize);
                            break;
                        case BinStrategy.Min:
                            binnerStrategy = new MinBinner(dataPair, binSize);
                            break;
                        case BinStrategy.First:
                            binnerStrategy = new FirstBinner(dataPair, binSize);
                            break;
                        case BinStrategy.Last:
                            binnerStrategy = new LastBinner(dataPair, binSize);
                            break;
                        case BinStrategy.Accumulative:
                            binnerStrategy = new AccumulateBinner(dataPair, binSize);
                            break;
                        case BinStrategy.RepeatFirstValue:
                            binnerStrategy = new RepeatFirstValueBinner(dataPair, binSize);
                            break;
                        default:
                            // A BinStrategy outside these six cases fails here at construction,
                            // before any data is binned.
                            throw new NotImplementedException("Unknow binning strategy");
                    }
                    lb.Add(binnerStrategy);

                    // The filler is added after the strategy, so it receives bins the strategy has
                    // already formed.
                    if (fillEmptyBins)
                    {
                        EmptyBinFiller.EmptyBinFiller emptyBinFiller;
                        switch (fieldInfo.BinStrategy)
                        {
                            case BinStrategy.Last:
                            case BinStrategy.RepeatFirstValue:
                                // Empty Last Bins should be filled with the last value
                                emptyBinFiller = new CarryForwardEmptyBinFiller(binSize, timezone);
                                break;
                            // First, Max and Min take the last closed price for an empty bin, not
                            // the field's own previous value.
                            case BinStrategy.First:
                            case BinStrategy.Max:
                            case BinStrategy.Min:
                                emptyBinFiller = new CarryForwardLastClosedEmptyBinFiller(binSize, timezone);
                                break;
                            case BinStrategy.Accumulative:
                                emptyBinFiller = new ZeroEmptyBinFiller(binSize, timezone);
                                break;
                            default:
                                throw new NotImplementedException("Unknown binning strategy");
                        }
                        lb.Add(emptyBinFiller);
                    }

                    _allFieldBinners.Add(fieldInfo, lb);
                }
            }
        }

        /// <summary>
        /// fromTimeSales and closePrice go unchanged to every stage; only the data list flows from
        /// one stage into the next. With a Max strategy and filling on, MaxBinner bins the data and
        /// its output is passed to CarryForwardLastClosedEmptyBinFiller, whose result is returned.
        /// </summary>
        public IList<DateTimeFieldDataPair> BinData(bool fromTimeSales, IntradayFieldInfo field, IList<DateTimeFieldDataPair> data, IList<DateTimeFieldDataPair> closePrice)
        {
            Contract.Requires(field != null);
            Contract.Requires(data != null);
            Contract.Requires(closePrice != null);

            IEnumerable<IBinner> ib;
            if (_allFieldBinners.TryGetValue(field, out ib))
            {
                var res = data;
                foreach (IBinner binner in ib)
                {
                    res = binner.BinData(fromTimeSales, res, closePrice);
                }
                return res;
            }
            else
            {
                // Only fields present in fieldBinInfos at construction are known; any other field
                // throws instead of being returned unbinned.
                throw new InvalidOperationException("Binner does not exist for field " + field.ToString());
            }
        }
    }
}
