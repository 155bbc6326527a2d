/*
 * Passes the blocking state requested through the interop interface to SettingsAction, logging it
 * first. The state is stored in a per-thread flag, so it only affects settings requests made on
 * the calling thread.
 */
using BelreVo.Interop.AtlasSettings;

namespace BelreVo.Utilities.Atlas.Settings
{
    public class ActionBlocker : IThreadBlocker
    {
        void IThreadBlocker.SetBlockingState(bool shouldBlock)
        {
            Log.Info(">>>>>>>>>  BLOCK STATE: " + shouldBlock);
            SettingsAction.ShouldBlock = shouldBlock;
        }
    }
}
