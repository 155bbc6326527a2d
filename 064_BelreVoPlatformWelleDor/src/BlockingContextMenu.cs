using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace BelreVo.Platform.WelleDor
{
    class BlockingContextMenu
    {
        enum MenuCreationMode
        {
            Deferred,
            Immediate
        }

        #region data fields

        /// <summary>
        /// The Wpf context menu we will display.
        /// </summary>
        private ContextMenu _contextMenu;

        private IWindowlessControl _wndlesscontrol;

        private uint? _id;

        private RoutedEventHandler _menuClosedHandler;

        private RoutedEventHandler _pumpStop;

        private Control _target;

        /// <summary>
        /// One shared placeholder child for every deferred submenu. WPF shows the submenu arrow
        /// only when ItemsSource is non-empty. Its identity also marks items whose submenu is still
        /// unbuilt.
        /// </summary>
        private readonly static IList _dummyMenu = new List<OurMenuItem>() { new OurMenuItem() };

        private MenuCreationMode _menuCreationMode;

        #endregion data fields

        #region properties

        private DispatcherPump _pump = new DispatcherPump();

        #endregion properties

        #region constructor

        public BlockingContextMenu(IWindowlessMenu menu, Control target, IWindowlessControl windowlesscontrol)
        {
            _wndlesscontrol = windowlesscontrol;
            _target = target;
            // reuse the context menu declared for the target
            _contextMenu = ContextMenuService.GetContextMenu(target);
            _contextMenu.PlacementTarget = target;
            _contextMenu.ItemContainerStyleSelector = new ContextMenuStyleSelector(target);
            // Items cannot be cleared while ItemsSource is set, so items left from an earlier menu
            // are cleared only when no source is bound.
            if (_contextMenu.ItemsSource == null && _contextMenu.Items.Count > 0)
            {
                _contextMenu.Items.Clear();
            }

            _pumpStop = new RoutedEventHandler(pump_stop);

            // build items for the menu from root menu
            foreach (var item in BuildMenuItems(menu))
            {
                _contextMenu.Items.Add(item);
            }

            _menuClosedHandler = new RoutedEventHandler(_menu_Closed);
            _contextMenu.Closed += _menuClosedHandler;
        }

        /// <summary>
        /// The first click wins. Once _id is set, later clicks are ignored, so exactly one command
        /// id is ever sent to the native control. The sender is the WPF MenuItem, whose Tag holds
        /// the native item.
        /// </summary>
        private void pump_stop(Object s, RoutedEventArgs e)
        {
            if (!_id.HasValue)
            {
                _id = ((IWindowlessMenuItem)(s as MenuItem).Tag).GetID();
                _pump.Stop();
            }
        }

        /// <summary>
        /// Changes the specification of the accelerator from '&D' to '_D', doubling literal '_'. '&&' for actual '&' becomes '&'.
        /// </summary>
        /// <param name="ampEscaped"></param>
        /// <returns></returns>
        private static string SwitchAccelerator(string ampEscaped)
        {
            // Tracks a pending '&' whose meaning depends on the next character. Examples: "&File"
            // becomes "_File", "A&&B" becomes "A&B", "a_b" becomes "a__b". A trailing lone '&' is
            // dropped.
            bool foundSingleAmp = false;
            StringBuilder result = new StringBuilder(ampEscaped.Length);
            foreach (char c in ampEscaped)
            {
                if (c == '&') // &&
                {
                    if (foundSingleAmp)
                    {
                        result.Append(c);
                        foundSingleAmp = false;
                    }
                    else
                    {
                        foundSingleAmp = true;
                    }
                    continue;
                }
                if (foundSingleAmp)
                {
                    result.Append('_');
                    foundSingleAmp = false;
                }
                if (c == '_')
                {
                    result.Append("_");
                }
                result.Append(c);
            }
            return result.ToString();
        }

        #endregion constructor

        #region static methods

        /// <summary>
        /// Handles deferred creation menu items.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CreateSubMenuItemsDeferred(
            object sender,
            RoutedEventArgs e)
        {
            OurMenuItem item = (OurMenuItem)sender;
            IWindowlessMenuItem nativeItem = (IWindowlessMenuItem)item.Tag;
            item.ItemsSource = this.BuildMenuItems(nativeItem.GetSubMenu());
            // Removing the handler means the native submenu is built only the first time it opens.
            // Later opens keep the real items that replaced the placeholder.
            item.SubmenuOpened -= CreateSubMenuItemsDeferred; // just do this once for each instance
        }

        /// <summary>
        /// Builds the menu items for the IWindowlessMenu paramter.
        /// </summary>
        /// <param name="menu"></param>
        private IEnumerable BuildMenuItems(IWindowlessMenu menu)
        {
            IList items = new List<Object>();

            // A null menu gives null, not an empty list. Deferred expansion then assigns null to
            // ItemsSource.
            if (menu == null)
            {
                return null;
            }

            uint count = menu.GetMenuItemCount();

            for (int i = 0; i < count; i++)
            {
                IWindowlessMenuItem nativeItem = menu.GetMenuItem(i);

                if (nativeItem.GetIsSeparator())
                {
                    items.Add(new Separator());
                }
                else
                {
                    OurMenuItem item = new OurMenuItem
                    {
                        Header = SwitchAccelerator(nativeItem.GetHeading()),
                        IsChecked = nativeItem.GetIsChecked(),
                        IsEnabled = nativeItem.GetIsEnabled(),
                        Tag = nativeItem
                    };

                    IWindowlessMenu subMenu = nativeItem.GetSubMenu();

                    if (subMenu != null)
                    {
                        // _menuCreationMode is never assigned, so it keeps its default of
                        // Deferred. The Immediate branch does not run.
                        if (_menuCreationMode == MenuCreationMode.Deferred)
                        {
                            // populate with dummy so submenu arrow appears
                            item.ItemsSource = _dummyMenu;

                            // get submenu items on demand based on opening event
                            item.SubmenuOpened += CreateSubMenuItemsDeferred;
                        }
                        else
                        {
                            item.ItemsSource = this.BuildMenuItems(subMenu);
                        }
                    }

                    // Every non-separator item gets the stop handler, even items that only open a
                    // submenu.
                    item.Click += _pumpStop;

                    items.Add(item);
                }
            }
            return items;
        }

        /// <summary>
        /// This method is dedicated to detaching handlers OurMenuItems in live (or rather dead) context menus
        /// and releasing the native menu items they wrap.
        /// </summary>
        /// <param name="list"></param>
        private void _detach_all(IEnumerable list)
        {
            // Detach all events for menus in the shutdown process. This method goes through all the menu (children)
            // and detaches tall events attached to all items in the menus (notably the _pumpStop).
            if (list != null)
            {
                foreach (var m in list)
                {
                    if (m is OurMenuItem item)
                    {
                        // Only items still holding the placeholder have the deferred handler
                        // attached. Expanded ones removed it themselves.
                        if (ReferenceEquals(item.ItemsSource, _dummyMenu))
                        {
                            item.SubmenuOpened -= CreateSubMenuItemsDeferred;                        
                        }

                        item.Click -= pump_stop;
                        // Recursion into the placeholder list reaches the shared dummy, whose Tag
                        // is null, so nothing is released for it.
                        _detach_all(item.ItemsSource);
                        if(item.Tag != null)
                        {
                            // Releases each wrapped COM item here, once per wrapper. Tag must not
                            // be used after this.
                            Marshal.ReleaseComObject(item.Tag);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Event handler for context menu closing.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e">Unused.</param>
        private void _menu_Closed(object sender, RoutedEventArgs e)
        {
            KillMenu();
        }

        public void KillMenu()
        {
            // KillMenu runs both from Closed and by direct call. Setting IsOpen to false can raise
            // Closed while the handler is still attached, which re-enters this method.
            _contextMenu.IsOpen = false;
            if (_contextMenu == null)
            {
                // the re-entered call has already torn the menu down
                return;
            }
            // Ends the nested loop in Show. Show's caller resumes only after this handler returns.
            _pump.Stop();

            _detach_all(_contextMenu.Items);
            _pumpStop = null;

            this._contextMenu.Items.Clear();
            if (_menuClosedHandler != null)
            {
                _contextMenu.Closed -= _menuClosedHandler;
                _menuClosedHandler = null;
            }

            if (_contextMenu != null)
            {
                _contextMenu = null;
            }

            // The chosen command is sent only after the WPF menu is torn down. With no click, no
            // id is sent, but MenuComplete still fires.
            if (_id != null)
            {
                //invoke our Process Menu ID
                _wndlesscontrol.ProcessMenuID((uint)_id);
            }

            FireMenuComplete();
        }

        /// <summary>
        /// Indicator MenuComplete event used to notify subscribers that _mousedown event has processed
        /// the ContextMenu.
        /// </summary>
        public event EventHandler MenuComplete;

        private void FireMenuComplete()
        {
            if (MenuComplete != null)
                MenuComplete(this, EventArgs.Empty);
        }

        /// <summary>
        /// Blocks the caller in a nested dispatcher loop until a click or close stops the pump.
        /// Input and rendering keep running meanwhile.
        /// </summary>
        public void Show()
        {
            _contextMenu.IsOpen = true;
            _pump.Run();
        }

        #endregion static methods
    }

    /// <summary>
    /// This is a replacement StyleSelector for the ContextMenu's ItemContainerStyleSelector.
    /// It prevents the menu's gray margins that we're not interested in having.
    /// </summary>
    class ContextMenuStyleSelector : StyleSelector
    {
        private Style _menuStyle;
        public ContextMenuStyleSelector(Control target)
        {
            // A missing "menuItemStyle" resource gives null here, and items then fall back to the
            // default style.
            _menuStyle = target.FindResource("menuItemStyle") as Style;
        }

        public override System.Windows.Style SelectStyle(object item, DependencyObject container)
        {
            if ((item is OurMenuItem) && (_menuStyle != null))
            {
                return _menuStyle;
            }
            return base.SelectStyle(item, container);
        }
    }
}
