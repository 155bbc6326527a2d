using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.EmptyBinFiller
{
    /// <summary>
    /// Filler that keeps the last bin's data shape but sets its value to NA.
    /// </summary>
    internal class ZeroEmptyBinFiller : EmptyBinFiller
    {
        public ZeroEmptyBinFiller(IntradayFrequency binSize, TimeZoneWrapper timezone)
            : base(binSize, timezone, false)
        {
        }
        
        protected override ResultData GetEmptyBinFieldData(ResultData lastBinFieldData, ResultData lastClosedPriceData)
        {
            Contract.Requires(lastBinFieldData != null);
            Contract.Requires(lastClosedPriceData != null);
            Contract.Ensures(Contract.Result<ResultData>() != null);

            var result = lastBinFieldData.With(NA.Val);// here result will take the same json type than the binFieldData ...must take care of marking the correct json type under slot. Therefore I consciously put NaData for the other properties
            return result;
        }
    }

}
