/*
 * Reports through IsVisible whether the window is currently visible.
 */
namespace BelreVo.Platform.Browser
{
    public interface WindowVisibilityMonitor
    {
        bool IsVisible();
    }
}
