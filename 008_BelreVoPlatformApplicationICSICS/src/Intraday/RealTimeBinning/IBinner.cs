using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning
{
    /// <summary>
    /// Interface for binning data
    /// </summary>
    internal interface IBinner
    {
        /// <summary>
        /// Function to bin data into discrete intervals
        /// </summary>
        /// <param name="alreadyBinnedForColapse">Checks if the data has already in terms of intervals fixed by backend taken care of</param>
        /// <param name="dataToBin">Data to bin</param>
        /// <param name="closePrice">Close price</param>
        /// <returns>Binned data</returns>
        IList<DateTimeFieldDataPair> BinData(bool alreadyBinnedForColapse, IList<DateTimeFieldDataPair> dataToBin, IList<DateTimeFieldDataPair> closePrice);
    }
}
