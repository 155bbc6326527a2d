/*
 * Menu delegate with no menu behind it. The menu is hidden, audit reads as off, the setters do
 * nothing, and the mode and the mode list are null rather than empty values.
 */
namespace BelreVo.Platform.Browser
{
    public class NullBroadcastMenuFunctionsDelegate : BroadcastMenuFunctionsDelegate
    {
        public bool ShouldDisplayMenu()
        {
            return false;
        }

        public string GetBroadcastMode()
        {
            return null;
        }

        public void SetBroadcastMode(string name)
        {
        }

        public bool GetAuditEnabled()
        {
            return false;
        }

        public void SetAuditEnabled(bool enabled)
        {
        }

        public string[] GetAvailableBroadcastModes()
        {
            return null;
        }
    }
}
