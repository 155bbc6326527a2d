/*
 * Hosts a WinForms NotifyIcon inside a WPF UserControl so the program can live in the system tray.
 * A WPF Menu set as TrayMenu is copied into a WinForms ContextMenu by UpdateMenu, and clicks on
 * the copies are raised back on the original WPF items. A left click starts a timer that opens the
 * menu unless a double click stops it first. Add-in events from DisabledAddins are marshalled to
 * the UI thread to refresh the icon and show balloons, and each balloon is paired with a hidden
 * temporary window that is queued until the balloon closes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using WinForms = System.Windows.Forms;
using Drawing = System.Drawing;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public class TrayIconControl : UserControl,IDisposable
    {
        /// <summary>
        /// Registered with no change callback, so setting TrayMenu alone does not rebuild the tray
        /// menu; UpdateMenu must be called afterwards.
        /// </summary>
        public static readonly DependencyProperty TrayMenuProperty = DependencyProperty.Register("TrayMenu", typeof(Menu), typeof(TrayIconControl), new UIPropertyMetadata(null));
        public event EventHandler DoubleClick;
        public event EventHandler BalloonTipClicked;
        /// <summary>
        /// Must equal the Name of the WPF menu item, because AddMenuItems copies that Name onto the
        /// WinForms item looked up by SendDiagnosticsMenuItem.
        /// </summary>
        public const string SendDiagnosticsMenuItemName = "SendDiagnosticsMenuItem";

        /// <summary>
        /// The Windows taskbar system tray icon.
        /// </summary>
        WinForms.NotifyIcon trayIcon = new WinForms.NotifyIcon();
        /// <summary>
        /// A set of windows that currently own a system tray icon.
        /// </summary>
        HashSet<Window> windowSet = new HashSet<Window>();

        /// <summary>
        /// A set of windows that are temporarily owning a systemtray icon in order to show balloons.
        /// </summary>
        Queue<TempTrayIconWindow> tempWindows = new Queue<TempTrayIconWindow>();

        /// <summary>
        /// Started by a left click and stopped either by its own tick, which opens the menu, or by
        /// a double click, so a single click opens the menu only after Settings.SingleClickDelay
        /// passes without a second click.
        /// </summary>
        private WinForms.Timer singleClickTimer;

        /// <summary>
        /// Gets or sets the tray menu.
        /// </summary>
        /// <value>The WPF tray menu.</value>
        public System.Windows.Controls.Menu TrayMenu
        {
            get { return (System.Windows.Controls.Menu)GetValue(TrayMenuProperty); }
            set { SetValue(TrayMenuProperty, value); }
        }

        internal System.Windows.Forms.NotifyIcon TrayIcon => trayIcon;

        internal Drawing.Icon Icon => trayIcon.Icon;

        /// <summary>
        /// Null when no context menu has been built yet.
        /// </summary>
        internal WinForms.MenuItem SendDiagnosticsMenuItem => trayIcon.ContextMenu?.MenuItems[SendDiagnosticsMenuItemName];

        public TrayIconControl()
        {
            // In the designer nothing is wired, so no static DisabledAddins subscriptions or
            // timers are created there.
            if (!DesignerProperties.GetIsInDesignMode(this))
            {
                trayIcon.BalloonTipClosed += new EventHandler(trayIcon_BalloonTipClosed);
                // A balloon click is handled as a close so the queued temporary window is
                // released, then forwarded as BalloonTipClicked with this control as the sender.
                trayIcon.BalloonTipClicked += delegate (object s, EventArgs e)
                {
                    trayIcon_BalloonTipClosed(s, e);
                    BalloonTipClicked?.Invoke(this, e);
                };
                trayIcon.DoubleClick += new EventHandler(trayIcon_doubleClicked);
                trayIcon.MouseClick += trayIcon_MouseClick;
                trayIcon.Text = Constants.AppTitleForDisplay;
                UpdateIcon();
                // These static events may be raised off the UI thread, which is why both handlers
                // dispatch through the application dispatcher.
                DisabledAddins.NewIgnoredAddinsDetected += DisabledAddins_NewIgnoredAddinsAdded;
                DisabledAddins.AddinsReenabled += DisabledAddins_AddinsReenabled;
                SetUpContextMenuTimer();
            }
        }

        private void SetUpContextMenuTimer()
        {
            singleClickTimer = new WinForms.Timer();
            // The timer is stopped before showing the menu so each delayed single click opens the
            // menu once instead of on every interval.
            singleClickTimer.Tick += delegate (object o, EventArgs e) {
                try
                {
                    singleClickTimer.Stop();
                    ShowMenu();
                }
                catch (Exception ex)
                {
                    // Also catches a failed reflection lookup in ShowMenu, so a missing method is
                    // only logged.
                    Log.Error("Error handling context menu timer click", ex);
                }
            };
            singleClickTimer.Interval = Settings.SingleClickDelay;
        }

        public void UpdateIcon()
        {
            Drawing.Icon newIcon = null;
            // The alert variant is chosen whenever the history reports any ignored add-in, and the
            // same icon is applied to the application windows.
            if (HistoryManager.HasIgnoredAddin())
            {
                newIcon = Properties.Resources.add_in_manager_icon_alert_multiple_sizes;
            }
            else
            {
                newIcon = Properties.Resources.add_in_manager_icon_multiple_sizes;
            }
            this.trayIcon.Icon = newIcon;
            App.SetWindowIcon(newIcon);
        }

        private void DisabledAddins_NewIgnoredAddinsAdded(AddinsEventArgs addinsArg)
        {
            // this occurs due to an external call, must dispatch to the UI thread
            App.Current.Dispatcher.Invoke(() => {
                UpdateIcon();
                ShowIgnoredUI(addinsArg.Addins);
            });
        }

        private void DisabledAddins_AddinsReenabled(AddinsEventArgs addinsArg)
        {
            // this occurs due to an external call, must dispatch to the UI thread
            App.Current.Dispatcher.Invoke(() => {
                ShowDisabledUI(addinsArg.Addins);
            });
        }

        private void trayIcon_BalloonTipClosed(object sender, EventArgs e)
        {
            // Queue order pairs balloons with windows: every ShowBalloon enqueues one window and
            // every close or click dequeues the oldest; with an empty queue nothing happens.
            if (tempWindows.Count > 0)
            {
                TempTrayIconWindow tempWindow = tempWindows.Dequeue();
                tempWindow.Close();
            }
        }

        private void trayIcon_doubleClicked(object sender, EventArgs e)
        {
            try
            {
                // The first click of a double click has already started the timer; stopping it
                // here cancels that pending menu.
                singleClickTimer.Stop();
                DoubleClick?.Invoke(this, e);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void trayIcon_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            try
            {
                // Only left clicks schedule the menu; other buttons are not handled here.
                if (e.Button == System.Windows.Forms.MouseButtons.Left)
                {
                    singleClickTimer.Start();
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void ShowMenu()
        {
            // The menu is opened through NotifyIcon's non-public ShowContextMenu so a left click
            // can show the same menu a right click does.
            MethodInfo mi = typeof(WinForms.NotifyIcon).GetMethod("ShowContextMenu", BindingFlags.Instance | BindingFlags.NonPublic);
            mi.Invoke(this.trayIcon, null);
        }

        public void RegisterWindow(Window window)
        {
            // A HashSet, so registering the same window twice counts it once; unregistering never
            // hides the icon again.
            windowSet.Add(window);

            // We don't show the trayicon until we have at least one window
            trayIcon.Visible = windowSet.Count > 0;
        }

        public void UnregisterWindow(Window window)
        {
            windowSet.Remove(window);
        }

        public void SetDiagnosticsMenuItemEnableState(bool state)
        {
            // Dispatched so it can be called from any thread; the null check covers a missing menu
            // or an item not named SendDiagnosticsMenuItem.
            Dispatcher.Invoke(new Action(() =>
            {
                if (SendDiagnosticsMenuItem != null)
                {
                    SendDiagnosticsMenuItem.Enabled = state;
                }
            }));
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            if (e.Property == VisibilityProperty)
            {
                // Hidden and Collapsed both hide the tray icon; only Visible shows it.
                trayIcon.Visible = ((Visibility)e.NewValue) == Visibility.Visible;
            }

            base.OnPropertyChanged(e);
        }

        public void Show()
        {
            trayIcon.Visible = true;
        }

        /// <summary>
        /// A helper class implementing a window that is registered with the system tray, but won't register with the application down.
        /// Need to use this when we want to display a balloon.
        /// </summary>
        internal sealed class TempTrayIconWindow : Window
        {
            public TempTrayIconWindow()
            {
                // Stays hidden but registers itself, which makes the tray icon visible, then
                // activates to come to the front before the balloon appears.
                Visibility = Visibility.Hidden;
                App.Current.TrayIcon.RegisterWindow(this);

                this.Activate();
            }

            protected override void OnClosed(EventArgs e)
            {
                // Removes itself from the registered set when trayIcon_BalloonTipClosed closes it.
                App.Current.TrayIcon.UnregisterWindow(this);
            }
        }

        public void UpdateMenu()
        {
            // Builds a fresh WinForms ContextMenu on every call, so later changes to TrayMenu
            // items need another UpdateMenu to appear.
            if (TrayMenu != null)
            {
                WinForms.ContextMenu menu = new WinForms.ContextMenu();

                AddMenuItems(TrayMenu.Items, menu.MenuItems);
                trayIcon.ContextMenu = menu;
            } else
            {
                trayIcon.ContextMenuStrip = null;
            }
        }

        /// <summary>
        /// Shows a balloon with the temporary window technique. Bringing the temporary window up on activation
        /// ensures that it is brought to the front of the Z-order, avoiding the balloon being obstructed.
        /// </summary>
        private void ShowBalloon(String Text, string Caption, System.Windows.Forms.ToolTipIcon Icon)
        {
            try
            {
                // The window is enqueued before the balloon is shown so the close or click handler
                // always has a window to dequeue; the balloon timeout is 10000 ms.
                tempWindows.Enqueue(new TempTrayIconWindow());
                Thread.Sleep(1);    // We have to sleep for a while to allow the activation to happen
                trayIcon.ShowBalloonTip(10000, Caption, Text, Icon);
                Thread.Sleep(1);    // We have to sleep for a while to allow the balloon to show
            }
            catch(Exception ex)
            {
                // Only the exception message is logged, and the balloon is silently skipped.
                Log.Error(ex.Message);
            }
        }

        private void ShowBalloon(String Text, string Caption)
        {
            ShowBalloon(Text, Caption, System.Windows.Forms.ToolTipIcon.Info);
        }

        /// <summary>
        /// Show tray notification letting user know had to disable an Add-in
        /// </summary>
        /// <param name="addinList"></param>
        private void ShowDisabledUI(IEnumerable<string> addinList)
        {
            ShowBalloon(NotificationFormat.ClearedAddinsMessage(addinList), "Restored disabled Add-in(s)");
        }

        /// <summary>
        /// Show tray notification that we have ignored crashed Add-in in the past
        /// </summary>
        /// <param name="addinList"></param>
        private void ShowIgnoredUI(IEnumerable<string> addinList)
        {
            ShowBalloon(NotificationFormat.IgnoredAddinsMessage(addinList), "Add-in(s) no longer being re-enabled", WinForms.ToolTipIcon.Warning);
        }

        /// <summary>
        /// Each WPF MenuItem with a header becomes a WinForms item holding a snapshot of its
        /// enabled, name and visible state; anything else, such as a Separator, becomes a "-"
        /// separator, so [Open, Separator, Exit] yields "Open", "-", "Exit".
        /// </summary>
        private void AddMenuItems(ItemCollection items, WinForms.Menu.MenuItemCollection collection)
        {
            for (int i = 0; i < items.Count; i++)
            {
                MenuItem wpfMenuItem = items[i] as MenuItem;

                if (wpfMenuItem != null && wpfMenuItem.Header != null)
                {
                    WinForms.MenuItem item = new WinForms.MenuItem(wpfMenuItem.Header.ToString());

                    item.Enabled = wpfMenuItem.IsEnabled;
                    item.Name = wpfMenuItem.Name;
                    item.Visible = wpfMenuItem.Visibility == Visibility.Visible;

                    // Clicking the copy raises the WPF Click routed event on the original item, so
                    // the existing WPF handlers run.
                    item.Click += delegate(object sender, EventArgs e)
                    {
                        RoutedEventArgs args = new RoutedEventArgs(MenuItem.ClickEvent, wpfMenuItem);
                        wpfMenuItem.RaiseEvent(args);
                    };

                    // Submenus are converted recursively before the item is added to its parent
                    // collection.
                    if (wpfMenuItem.Items.Count > 0)
                        AddMenuItems(wpfMenuItem.Items, item.MenuItems);

                    collection.Add(item);
                } else
                {
                    collection.Add("-");
                }
            }
        }

        static class NotificationFormat
        {
            /// <summary>
            /// The list is appended only when hadEntries is true, for example "2 ...
            /// entries:\nA\nB".
            /// </summary>
            private static string ConstructMessage(string head, bool hadEntries, IEnumerable<string> items)
            {
                string finalStr = head;
                if (hadEntries)
                {
                    finalStr += GetItemsString(items);
                }

                return finalStr;
            }

            private static string GetItemsString(IEnumerable<string> items)
            {
                return ":\n" + string.Join("\n", items);
            }

            private static string ClearedHeadline(IEnumerable<string> items)
            {
                // Count() enumerates the sequence each time it is called; one item selects the
                // singular wording.
                string entry = items.Count() == 1 ? "entry was" : "entries were";

                return items.Count().ToString() + " disabled Contoso Add-in " + entry + " cleared";
            }

            private static string IgnoredHeadline(IEnumerable<string> items)
            {
                string entry = items.Count() == 1 ? "entry" : "entries";

                return items.Count().ToString() + " Contoso Add-in " + entry + " will no longer be re-enabled";
            }

            public static string ClearedAddinsMessage(IEnumerable<string> items)
            {
                // For {"A","B"} this yields "2 disabled Contoso Add-in entries were
                // cleared:\nA\nB\nPlease restart affected applications to load Add-ins"; for an
                // empty list only "0 disabled Contoso Add-in entries were cleared".
                var notifyStr = ConstructMessage(ClearedHeadline(items), items.Any(), items);

                if (items.Any())
                {
                    notifyStr += "\nPlease restart affected applications to load Add-ins";
                }

                return notifyStr;
            }

            public static string IgnoredAddinsMessage(IEnumerable<string> items)
            {
                // For {"X"} this yields "1 Contoso Add-in entry will no longer be re-enabled:\nX";
                // an empty list gives the headline alone.
                return ConstructMessage(IgnoredHeadline(items), items.Any(), items);
            }
        }

        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            // IsDisposed is set first, and the icon is hidden before it is disposed so it leaves
            // the tray.
            IsDisposed = true;
            trayIcon.Visible = false;
            trayIcon.Dispose();
            trayIcon = null;
        }
    }
}
