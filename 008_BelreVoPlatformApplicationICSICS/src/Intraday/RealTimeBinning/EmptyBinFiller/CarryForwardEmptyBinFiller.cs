/*
 * Empty-bin filler that repeats the field's own last bin value, passing false as the base class's
 * third constructor argument.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.EmptyBinFiller
{
    class CarryForwardEmptyBinFiller : EmptyBinFiller
    {
        public CarryForwardEmptyBinFiller(IntradayFrequency binSize, TimeZoneWrapper timezone)
            : base(binSize, timezone, false)
        {
        }

        protected override ResultData GetEmptyBinFieldData(ResultData lastBinFieldData, ResultData lastClosedPriceData)
        {
            Contract.Requires(lastBinFieldData != null, "lastBinFieldData != null");
            Contract.Requires(lastClosedPriceData != null, "lastClosedPriceData != null");
            Contract.Ensures(Contract.Result<ResultData>() != null);

            // The previous bin's entry is returned as-is; the closed price is ignored.
            return lastBinFieldData;
        }
    }
}
