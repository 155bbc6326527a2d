/*
 * Runs a tray icon for sync progress whose context menu raises ShowProgressRequested,
 * SettingsRequested or CancelRequested for the owner to handle, and which shows info or error
 * balloons. An error balloon stores a link and removes the context menu; clicking that balloon
 * posts a "Sidebar.ProcessLink" COI event carrying the link, while clicks on info balloons are
 * ignored. A left click on the icon replays the last balloon. The menu and icon are built in the
 * constructor, but the icon appears only after Show, and Dispose releases both.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.Chronos.Services.Component
{
    public class SyncNotificationIcon: IDisposable
    {
        private const int IconDimension = 40;

        /// <summary>
        /// Balloon display time, also reused when a left click replays the balloon.
        /// </summary>
        private const int BalloonTipShowTimeInMs = 3000;

        private ContextMenuStrip _iconContextMenu;

        private NotifyIcon _notifyIcon;

        private readonly ICoiDirectorInternal _coiDirectorInternal;

        /// <summary>
        /// Set by ShowBalloonError and cleared by ShowBalloonTip; it is only read when an error
        /// balloon is clicked.
        /// </summary>
        private string _syvarelLink;

        public event EventHandler<EventArgs> ShowProgressRequested;

        public event EventHandler<EventArgs> SettingsRequested;

        public event EventHandler<EventArgs> CancelRequested;

        /// <summary>
        /// Create a notification icon
        /// </summary>
        public SyncNotificationIcon(ICoiDirectorInternal coiDirectorInternal)
        {
            // Menu order is Show progress, a separator, then Settings and Cancel; each item only
            // forwards to one of the public events.
            _iconContextMenu = new ContextMenuStrip();

            ToolStripMenuItem showProgres = new ToolStripMenuItem();
            showProgres.Text = Properties.Resources.NotificationIconMenuCaptionShowProgress;
            showProgres.Click += new EventHandler(IconContextMenu_OnShowProgress);

            ToolStripMenuItem settingsProgres = new ToolStripMenuItem();
            settingsProgres.Text = Properties.Resources.NotificationIconMenuCaptionSettings;
            settingsProgres.Click+= IconContextMenu_OnSettings;

            ToolStripMenuItem cancel = new ToolStripMenuItem();
            cancel.Text = Properties.Resources.NotificationIconMenuCaptionCancel;
            cancel.Click += IconContextMenu_OnCancel;

            this._iconContextMenu.Items.Add(showProgres);
            this._iconContextMenu.Items.Add(new ToolStripSeparator());
            this._iconContextMenu.Items.Add(settingsProgres);
            this._iconContextMenu.Items.Add(cancel);

            _notifyIcon = new NotifyIcon();
            // MouseUp drives the left-click replay, while right clicks open the context menu
            // whenever one is attached.
            _notifyIcon.MouseUp += NotifyIcon_OnMouseClick;
            _notifyIcon.BalloonTipClicked += NotifyIcon_OnBalloonTipClicked;
            _coiDirectorInternal = coiDirectorInternal;
        }


        /// <summary>
        /// Shows notification icon in the system tray.
        /// </summary>
        public void Show()
        {
            if (_notifyIcon.Visible)
            {
                return;
            }

            // A missing resource stream leaves the icon image unset, while the entry is still
            // shown.
            using (Stream stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(Properties.Resources.NotificationIconImage))
            {
                if (stream != null)
                {
                    using (Bitmap bmp = new Bitmap(stream))
                    {
                        // The handle from GetHicon is not owned by Icon.FromHandle, so DestroyIcon
                        // frees it once the 40x40 icon exists.
                        IntPtr hIcon = bmp.GetHicon();
                        using (Icon icon = Icon.FromHandle(hIcon))
                        {
                            _notifyIcon.Icon = new Icon(icon, IconDimension, IconDimension);
                        }

                        WinApi.DestroyIcon(hIcon);
                    }
                }
            }

            // The menu is attached here, but because of the early return, a visible icon that lost
            // its menu in ShowBalloonError does not get it back from this method.
            _notifyIcon.ContextMenuStrip = this._iconContextMenu;
            _notifyIcon.Text = Properties.Resources.ChronosFriendlyName;
            _notifyIcon.Visible = true;
        }

        /// <summary>
        /// Show a balloon notification with a given text as body
        /// </summary>
        public void ShowBalloonTip(string text)
        {
            // Clearing the link keeps an earlier error link from being attached to this info
            // balloon.
            _syvarelLink = null;
            _notifyIcon.BalloonTipTitle = Properties.Resources.ChronosFriendlyName;
            _notifyIcon.BalloonTipIcon = ToolTipIcon.Info;
            _notifyIcon.BalloonTipText = text;

            _notifyIcon.ShowBalloonTip(BalloonTipShowTimeInMs);
        }

        /// <summary>
        /// Show a balloon notification with a given text as body and a syvarel link.
        /// </summary>
        public void ShowBalloonError(string text, string syvarelLink)
        {
            _syvarelLink = syvarelLink;
            _notifyIcon.BalloonTipTitle = Properties.Resources.ChronosFriendlyName;
            _notifyIcon.BalloonTipIcon = ToolTipIcon.Error;
            _notifyIcon.BalloonTipText = text;
            // With the menu detached, the icon offers no Show progress, Settings or Cancel entries
            // after an error until Show runs again on a hidden icon.
            _notifyIcon.ContextMenuStrip = null;

            _notifyIcon.ShowBalloonTip(BalloonTipShowTimeInMs);
        }

        /// <summary>
        /// Event handler for click a notification icon
        /// </summary>
        private void NotifyIcon_OnMouseClick(object sender, MouseEventArgs args)
        {
            // Replays whatever balloon was last configured; while the text is empty no balloon has
            // been set up, so nothing happens.
            if (args.Button == MouseButtons.Left && !string.IsNullOrEmpty(this._notifyIcon.BalloonTipText))
            {
                // Ensure the notification bubble is shown
                this._notifyIcon.ShowBalloonTip(BalloonTipShowTimeInMs);
            }
        }

        /// <summary>
        /// Event handler for click on balloon tip
        /// </summary>
        private void NotifyIcon_OnBalloonTipClicked(object sender, EventArgs e)
        {
            // An error balloon is recognised by its icon, since ShowBalloonTip always sets Info
            // and ShowBalloonError always sets Error.
            if (_notifyIcon.BalloonTipIcon != ToolTipIcon.Error)
            {
                return;
            }

            try
            {
                // Errors from creating or posting the COI event are logged and swallowed inside
                // this UI handler.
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

        private void IconContextMenu_OnShowProgress(object sender, EventArgs e)
        {
            // Raised with this icon as sender and empty arguments; nothing happens when no one has
            // subscribed.
            if (ShowProgressRequested != null)
            {
                ShowProgressRequested(this, EventArgs.Empty);
            }
        }

        private void IconContextMenu_OnSettings(object sender, EventArgs e)
        {
            if (SettingsRequested!= null)
            {
                SettingsRequested(this, EventArgs.Empty);
            }
        }

        private void IconContextMenu_OnCancel(object sender, EventArgs e)
        {
            if (CancelRequested != null)
            {
                CancelRequested(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Implement IDisposable
        /// </summary>
        public void Dispose()
        {
            // Each field is nulled after disposal so a second Dispose call skips it.
            if (_iconContextMenu != null)
            {
                _iconContextMenu.Dispose();
                _iconContextMenu = null;
            }

            if (this._notifyIcon != null)
            {
                _notifyIcon.BalloonTipClicked -= NotifyIcon_OnBalloonTipClicked;
                _notifyIcon.MouseUp -= NotifyIcon_OnMouseClick;
                this._notifyIcon.Dispose();
                this._notifyIcon = null;
            }
        }
    }
}
