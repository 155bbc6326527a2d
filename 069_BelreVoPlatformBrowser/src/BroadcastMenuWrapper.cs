/*
 * Typed view of the broadcast menu state: a settable BroadcastMode and audit flag, a display
 * check, and one flag for each mode option.
 */
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    public interface BroadcastMenuWrapper
    {
        bool ShouldDisplayMenu { get; }
        BroadcastMode BroadcastMode { get; set; }
        bool AuditEnabled { get; set; }
        bool HasSend { get; }
        bool HasReceive { get; }
        bool HasSendAndReceive { get; }
        bool HasOff { get; }
    }
}
