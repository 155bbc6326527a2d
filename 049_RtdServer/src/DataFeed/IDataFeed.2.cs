using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    /// <summary>
    /// Live feed connection raising data messages and control events.
    /// </summary>
    public interface IDataFeed : IFDF, IDisposable
    {
        event Action<int, IRT_Message> OnMessage;
        event Action<bool, IRT_Message> OnControl;
    }
}
