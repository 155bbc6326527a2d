/*
 * Pass-through binner that returns the list it receives, unmodified, ignoring the flag and the
 * closed prices.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning 
{
    class NoopBinner : IBinner
    {
        public IList<DateTimeFieldDataPair> BinData(bool alreadyBinnedForColapse, IList<DateTimeFieldDataPair> dataToBin, IList<DateTimeFieldDataPair> closedPrice)
        {
            Contract.Requires(dataToBin != null);
            Contract.Requires(closedPrice != null, "closePrice != null");
            Contract.Ensures(Contract.Result<IEnumerable<DateTimeFieldDataPair>>() != null);
            // The same instance comes back, so changing the result changes the input.
            return dataToBin;
        }
    }
}
