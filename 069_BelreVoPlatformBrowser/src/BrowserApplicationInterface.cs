using System;
using System.Windows.Media;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// The component application of a browser window. The host's commands go to the handlers that
    /// the window's control sets; a plain browser application shows a browser window and has no
    /// workstation to send messages to.
    /// </summary>
    public class BrowserApplicationInterface : WpfComponentApplication
    {
        public Action PrintHandler { get; set; }
        public Action DownloadHandler { get; set; }
        public Action ZoomInHandler { get; set; }
        public Action ZoomOutHandler { get; set; }
        public Action ZoomResetHandler { get; set; }
        public Action RefreshDataHandler { get; set; }
        public Action ScreenPositionChangingHandler { get; set; }
        public Action OnLockedHandler { get; set; }
        public Action OnUnLockedHandler { get; set; }
        public Action<bool> ToolbarVisibilityHandler { get; set; }

        /// <summary>
        /// Raised with the host's home exchange when it changes.
        /// </summary>
        public event Action<string> LocalExchangeChanged;

        /// <summary>
        /// Whether changes of the application's properties are passed on to its window.
        /// </summary>
        protected bool NotificationsEnabled { get; set; }

        protected void OnLocalExchangeChanged(string exchange)
        {
            LocalExchangeChanged?.Invoke(exchange);
        }

        public virtual void SendBrowserMessage(string message)
        {
        }

        protected override Visual CreateRootVisual()
        {
            return new BrowserWindow();
        }
    }
}
