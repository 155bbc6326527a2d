/*
 * Shows a tray icon that can raise an error balloon, and clicking the balloon asks the COI
 * director to process a stored link through a "Sidebar.ProcessLink" event. The link is fixed at
 * construction. The first error balloon starts a timer that disposes the whole icon once the
 * balloon's display time has passed, so each instance serves one short-lived notification. Show
 * loads the icon image from an embedded resource, and only while the icon is hidden.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Timer = System.Windows.Forms.Timer;
using ToolTipIcon = System.Windows.Forms.ToolTipIcon;

namespace BelreVo.Chronos.Services.Component
{
    /// <summary>
    /// Notification icon for registered subscriptions.
    /// </summary>
    internal class SubscriptionNotificationIcon: IDisposable
    {
        /// <summary>
        /// Width and height in pixels of the icon built from the resource bitmap.
        /// </summary>
        private const int IconDimension = 40;

        /// <summary>
        /// Used both as the balloon timeout and as the auto-disposal timer interval, so the icon
        /// goes away about 10 seconds after the first error balloon.
        /// </summary>
        private const int BalloonTipShowTimeInMs = 10000;

        private System.Windows.Forms.NotifyIcon _notifyIcon;

        private readonly ICoiDirectorInternal _coiDirectorInternal;

        private readonly string _syvarelLink;

        /// <summary>
        /// Created on the first ShowBalloonError only; later calls reuse the running timer and do
        /// not restart the countdown.
        /// </summary>
        private Timer _autoDisposalTimer;

        /// <summary>
        /// Create a notification icon
        /// </summary>
        public SubscriptionNotificationIcon(ICoiDirectorInternal coiDirectorInternal, string syvarelLink)
        {
            _notifyIcon = new System.Windows.Forms.NotifyIcon();
            _notifyIcon.BalloonTipClicked += NotifyIcon_OnBalloonTipClicked;
            _coiDirectorInternal = coiDirectorInternal;
            _syvarelLink = syvarelLink;
        }

        /// <summary>
        /// Shows notification icon in the system tray.
        /// </summary>
        public void Show()
        {
            if(_notifyIcon.Visible)
            {
                return;
            }

            // If the resource stream is missing, no icon image is assigned, but the tray entry is
            // still made visible with its text.
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(Properties.Resources.NotificationIconImage))
            {
                if (stream != null)
                {
                    using (Bitmap bmp = new Bitmap(stream))
                    {
                        // GetHicon returns an unmanaged handle that Icon.FromHandle does not own,
                        // so DestroyIcon releases it after the sized icon has been built.
                        IntPtr hIcon = bmp.GetHicon();
                        using (Icon icon = Icon.FromHandle(hIcon))
                        {
                            _notifyIcon.Icon = new Icon(icon, IconDimension, IconDimension);
                        }
                        WinApi.DestroyIcon(hIcon);
                    }
                }
            }

            _notifyIcon.Text =  Properties.Resources.ChronosFriendlyName;
            _notifyIcon.Visible = true;
        }

        /// <summary>
        /// Show a balloon notification
        /// </summary>
        public void ShowBalloonError(string text)
        {
            _notifyIcon.BalloonTipTitle = Properties.Resources.ChronosFriendlyName;
            _notifyIcon.BalloonTipIcon = ToolTipIcon.Error;
            _notifyIcon.BalloonTipText = text;

            _notifyIcon.ShowBalloonTip(BalloonTipShowTimeInMs);

            if (_autoDisposalTimer == null)
            {
                _autoDisposalTimer = new Timer {Interval = BalloonTipShowTimeInMs};
                _autoDisposalTimer.Tick += _autoDisposalTimer_Tick;
                _autoDisposalTimer.Start();
            }
        }

        /// <summary>
        /// If error balloon tip is clicked, than open its url.
        /// </summary>
        private void NotifyIcon_OnBalloonTipClicked(object sender, EventArgs e)
        {
            try
            {
                // The pattern test skips posting when the COM class does not expose ICoiEvent, and
                // any failure is logged rather than thrown out of the click handler.
                if (new CoiEventImplClass() is ICoiEvent coiEvent)
                {
                    coiEvent.ActionID = "Sidebar.ProcessLink";
                    coiEvent.SetProperty("SidebarParam", _syvarelLink);
                    _coiDirectorInternal.PostCoiEvent(coiEvent);
                }
            }
            catch (Exception exc)
            {
                OfficeLogger.Error(exc);
            }
        }

        private void _autoDisposalTimer_Tick(object sender, EventArgs e)
        {
            // Guards against a tick arriving after the timer has already been cleared, so disposal
            // runs once.
            if (_autoDisposalTimer == null)
            {
                return;
            }

            _autoDisposalTimer.Tick -= _autoDisposalTimer_Tick;
            _autoDisposalTimer.Stop();
            _autoDisposalTimer = null;
            // After this the notify icon is null, so this instance cannot show anything again.
            this.Dispose();
        }

        /// <summary>
        /// Implement IDisposable
        /// </summary>
        public void Dispose()
        {
            // The null check makes repeated calls harmless, such as a timer tick that follows an
            // explicit Dispose.
            if (this._notifyIcon != null)
            {
                _notifyIcon.BalloonTipClicked -= NotifyIcon_OnBalloonTipClicked;
                this._notifyIcon.Dispose();
                this._notifyIcon = null;
            }
        }
    }
}
