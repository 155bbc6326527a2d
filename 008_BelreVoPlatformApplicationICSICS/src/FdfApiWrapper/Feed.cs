using System;
using BelreVo.Interop.EvdaRex;
using BelreVo.Interop.EvdaRex.Feed;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper
{
    /// <summary>
    /// The real-time feed: its COM class, or where the process has no COM runtime (ole32), the
    /// local feed of this machine.
    /// </summary>
    internal static class Feed
    {
        public static FDF Create()
        {
            try
            {
                return new FDFClass();
            }
            catch (DllNotFoundException)
            {
                return new StandInFeed();
            }
        }
    }
}
