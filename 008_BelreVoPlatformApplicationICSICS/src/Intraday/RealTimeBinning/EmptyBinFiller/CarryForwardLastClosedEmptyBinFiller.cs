/*
 * Empty-bin filler that fills a gap with the last closed price instead of the field's previous
 * value, passing true as the base class's third constructor argument.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.EmptyBinFiller
{
    class CarryForwardLastClosedEmptyBinFiller : EmptyBinFiller
    {
        public CarryForwardLastClosedEmptyBinFiller(IntradayFrequency binSize, TimeZoneWrapper timezone)
            : base(binSize, timezone, true)
        {
        }

        protected override ResultData GetEmptyBinFieldData(ResultData lastBinFieldData, ResultData lastClosedPriceData)
        {
            Contract.Requires(lastBinFieldData != null, "lastBinFieldData != null");
            Contract.Requires(lastClosedPriceData != null, "lastClosedPriceData != null");
            Contract.Ensures(Contract.Result<ResultData>() != null);

            // The field's own last bin value is ignored; the gap takes the last closed price.
            return lastClosedPriceData;
        }
    }
}
