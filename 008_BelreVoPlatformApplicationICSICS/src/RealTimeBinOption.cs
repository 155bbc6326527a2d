/*
 * Real-time bin option; Default's Description is empty, the others FS and B.
 */
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public enum RealTimeBinOption {
        [Description("")] Default,
        [Description("FS")] FullSubscription,
        [Description("B")] Binned
    }
}
