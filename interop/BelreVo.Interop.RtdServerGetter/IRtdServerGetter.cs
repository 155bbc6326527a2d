// Interop assembly of the program's RTD server getter, written from its implementer (049's
// RtdServerHolder): it hands out the one running RTD server.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.RtdServerGetter
{
    [ComVisible(true), Guid("742BF446-0F6C-4464-B06D-831DBAFB36EC"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IRtdServerGetter
    {
        /// <summary>The running RTD server (RtdServer.Rtd), made on first call.</summary>
        [DispId(1)] object GetRtdServer();
    }
}
