/*
 * Gets and sets a broadcast mode name and an audit flag, lists the available modes, and decides
 * whether the menu is displayed.
 */
namespace BelreVo.Platform.Browser
{
    public interface BroadcastMenuFunctionsDelegate
    {
        bool ShouldDisplayMenu();

        string GetBroadcastMode();
        void SetBroadcastMode(string name);
        bool GetAuditEnabled();
        void SetAuditEnabled(bool enabled);
        string[] GetAvailableBroadcastModes();
    }
}
