/*
 * Reports visibility by reading the browser window's IsVisible property on each call.
 */
namespace BelreVo.Platform.Browser
{
    public class WindowVisibilityMonitorImpl : WindowVisibilityMonitor
    {
        private readonly BrowserWindow browserWindow;

        public WindowVisibilityMonitorImpl(BrowserWindow browserWindow)
        {
            this.browserWindow = browserWindow;
        }

        public bool IsVisible()
        {
            return this.browserWindow.IsVisible;
        }
    }
}
