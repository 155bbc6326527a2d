namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Collections;
    using System.Collections.Specialized;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Input;

    /// <summary>A tab control which returns TabItems and holds business entities</summary>
    public class ComponentTabControl : TabControl
    {
        /// <summary>Name of the style to use for displaying tabs for the top tab item placement</summary>
        public static string ComponentTabItemTopStyleKey
        {
            get { return "ComponentTabItemTopStyle"; }
        }

        /// <summary>Name of the style to use for displaying tabs for the bottom tab item placement</summary>
        public static string ComponentTabItemBottomStyleKey
        {
            get { return "ComponentTabItemBottomStyle"; }
        }

        /// <summary>Name of the style to use for displaying tabs for the left tab item placement</summary>
        public static string ComponentTabItemLeftStyleKey
        {
            get { return "ComponentTabItemLeftStyle"; }
        }

        /// <summary>Name of the style to use for displaying tabs for the right tab item placement</summary>
        public static string ComponentTabItemRightStyleKey
        {
            get { return "ComponentTabItemRightStyle"; }
        }

        /// <summary>Adding tabs</summary>
        public static RoutedCommand AddTabCommand = new RoutedCommand();

        /// <summary>Removing tabs</summary>
        public static RoutedCommand RemoveTabCommand = new RoutedCommand();

        /// <summary>Move Tabs</summary>
        public static RoutedCommand MoveTabCommand = new RoutedCommand();

        /// <summary>Scroll tab towards left</summary>
        public static RoutedCommand ScrollTabLeft = new RoutedCommand();

        /// <summary>Scroll tab towards right</summary>
        public static RoutedCommand ScrollTabRight = new RoutedCommand();

        /// <summary>Scroll tab towards top</summary>
        public static RoutedCommand ScrollTabUp = new RoutedCommand();

        /// <summary>Scroll tab towards Bottom</summary>
        public static RoutedCommand ScrollTabDown = new RoutedCommand();

        /// <summary>Default AddTabCommand that throws an exception to remind the programmer that the control doesn't know how to add tabs</summary>
        private static RoutedCommand DefaultAddTabCommand = new RoutedCommand();

        /// <summary>Default RemoveTabCommand that removes the item if its in the collection of iteme</summary>
        private static RoutedCommand DefaultRemoveTabCommand = new RoutedCommand();

        /// <summary>Default DefaultMoveTabCommand that moves the item if its in the collection of iteme</summary>
        private static RoutedCommand DefaultMoveTabCommand = new RoutedCommand();

        /// <summary>DependencyProperty for attaching a command to when tabs are added</summary>
        public static readonly DependencyProperty AddTabProperty = DependencyProperty.Register("AddTab", typeof(ICommand), typeof(ComponentTabControl), new FrameworkPropertyMetadata(DefaultAddTabCommand));

        /// <summary>DependencyProperty for attaching a command to when tabs are removed</summary>
        public static readonly DependencyProperty RemoveTabProperty = DependencyProperty.Register("RemoveTab", typeof(ICommand), typeof(ComponentTabControl), new FrameworkPropertyMetadata(DefaultRemoveTabCommand));

        /// <summary>DependencyProperty for attaching a command to when tabs are moved</summary>
        public static readonly DependencyProperty MoveTabProperty = DependencyProperty.Register("MoveTab", typeof(ICommand), typeof(ComponentTabControl), new FrameworkPropertyMetadata(DefaultMoveTabCommand));

        /// <summary>DependencyProperty for showing or hiding the tab strip.</summary>
        public static readonly DependencyProperty TabStripVisibilityProperty = DependencyProperty.Register("TabStripVisibility", typeof(Visibility), typeof(ComponentTabControl), new FrameworkPropertyMetadata(Visibility.Visible));

        /// <summary>DependencyProperty for determining whether the DockedTabItemContextButton should be shown on Docked TabItem(s)</summary>
        public static readonly DependencyProperty HeaderLayoutModeProperty = DependencyProperty.Register("HeaderLayoutMode", typeof(HeaderLayoutMode), typeof(ComponentTabControl), new FrameworkPropertyMetadata(HeaderLayoutMode.Default, FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>Static CLR Constructor for an Attached Behavior </summary>
        static ComponentTabControl()
        {
            // Its default style (Themes/Generic.xaml) holds the template parts and buttons named here.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ComponentTabControl), new FrameworkPropertyMetadata(typeof(ComponentTabControl)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(AddTabCommand, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(RemoveTabCommand, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            // The default commands are the initial values of AddTab, RemoveTab and MoveTab.
            // Binding them here means that, when nothing else is bound, executing the property's
            // command routes back into this control and its Do-Default methods.
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(DefaultAddTabCommand, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(DefaultRemoveTabCommand, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(ScrollTabLeft, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(ScrollTabRight, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(ScrollTabUp, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(ScrollTabDown, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(MoveTabCommand, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            CommandManager.RegisterClassCommandBinding(typeof(ComponentTabControl), new CommandBinding(DefaultMoveTabCommand, new ExecutedRoutedEventHandler(CommandExecuted), new CanExecuteRoutedEventHandler(CanExecute)));
            // Drag-reordering is reported by the panel as TabMovedEvent rather than as a command.
            // This class handler turns it into a MoveTab execution.
            EventManager.RegisterClassHandler(typeof(ComponentTabControl), ComponentTabPanel.TabMovedEvent, new TabMovedEventHandler(TabMoved));
        }

        /// <summary>An event for when the move event is completed</summary>
        /// <param name="sender">Source of the event</param>
        /// <param name="e">The event data</param>
        private static void TabMoved(object sender, TabMovedEventArgs e)
        {
            // The cast holds because the handler is registered only for ComponentTabControl.
            var tabControl = (ComponentTabControl)sender;
            if (tabControl.MoveTab != null)
            {
                // The whole TabMovedEventArgs is the parameter, not the item. DoDefaultMove and
                // any custom MoveTab command therefore receive the event args.
                tabControl.MoveTab.Execute(e);
            }

            // The event is marked handled even when MoveTab is null, so a tab control further up
            // the tree never handles the same move again.
            e.Handled = true;
        }

        /// <summary>A method run when the control is trying to carry out one of its commands</summary>
        /// <param name="sender">Source of the event</param>
        /// <param name="e">The event data</param>
        private static void CommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            var tabControl = (ComponentTabControl)sender;
            var iScrollInfo = tabControl.PART_IScrollInfo;

            if (e.Command == AddTabCommand)
            {
                if (tabControl.AddTab != null)
                {
                    tabControl.AddTab.Execute(e.Parameter);
                }
            }
            else if (e.Command == DefaultAddTabCommand)
            {
                tabControl.DoDefaultAdd();
            }
            else if (e.Command == RemoveTabCommand)
            {
                // The command parameter is the TabItem container. It is mapped back to the data
                // item so that RemoveTab works on the entity rather than the visual.
                var item = tabControl.ItemContainerGenerator.ItemFromContainer(e.Parameter as TabItem);
                if (tabControl.RemoveTab != null)
                {
                    tabControl.RemoveTab.Execute(item);
                }
            }
            else if (e.Command == DefaultRemoveTabCommand)
            {
                // DefaultRemoveTabCommand is itself the RemoveTab value when nothing else is
                // bound. It receives the data item produced above, which DoDefaultRemove looks up
                // in Items.
                tabControl.DoDefaultRemove(e.Parameter);
            }
            else if (e.Command == ScrollTabLeft)
            {
                // Without the template part the scroll commands do nothing and stay unhandled.
                if (iScrollInfo != null)
                {
                    iScrollInfo.MouseWheelLeft();
                    e.Handled = true;
                }
            }
            else if (e.Command == ScrollTabRight)
            {
                if (iScrollInfo != null)
                {
                    iScrollInfo.MouseWheelRight();
                    e.Handled = true;
                }
            }
            else if (e.Command == ScrollTabDown)
            {
                if (iScrollInfo != null)
                {
                    iScrollInfo.MouseWheelDown();
                    e.Handled = true;
                }
            }
            else if (e.Command == ScrollTabUp)
            {
                if (iScrollInfo != null)
                {
                    iScrollInfo.MouseWheelUp();
                    e.Handled = true;
                }
            }
            else if (e.Command == DefaultMoveTabCommand)
            {
                // The parameter is the TabMovedEventArgs passed in TabMoved.
                tabControl.DoDefaultMove(e.Parameter as TabMovedEventArgs);
                e.Handled = true;
            }
        }

        /// <summary>Determines whether a specified tab control command can execute</summary>
        /// <param name="sender">Source of the event</param>
        /// <param name="e">The event data</param>
        private static void CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            var tabControl = (ComponentTabControl)sender;
            if (e.Command == AddTabCommand)
            {
                // A parameter that is not a container yields a null item rather than failing the
                // query.
                var parameter = e.Parameter is DependencyObject ? tabControl.ItemContainerGenerator.ItemFromContainer(e.Parameter as DependencyObject) : null;
                if (tabControl.AddTab != null)
                {
                    e.CanExecute = RoutedCommandHelper.InvokeCanExecute(tabControl.AddTab, tabControl, parameter);
                }

                // The query is handled even when AddTab is null, so it does not keep routing to
                // outer elements.
                e.Handled = true;
            }
            else if (e.Command == DefaultAddTabCommand)
            {
                e.CanExecute = true;
                e.Handled = true;
            }
            else if (e.Command == RemoveTabCommand)
            {
                // Remove and move queries need the TabItem container as parameter. Anything else
                // reports the command as unavailable.
                if (!(e.Parameter is DependencyObject))
                {
                    e.Handled = true;
                    e.CanExecute = false;
                    return;
                }

                var item = tabControl.ItemContainerGenerator.ItemFromContainer(e.Parameter as DependencyObject);
                if (tabControl.RemoveTab != null)
                {
                    e.CanExecute = RoutedCommandHelper.InvokeCanExecute(tabControl.RemoveTab, tabControl, item);
                }

                e.Handled = true;
            }
            else if (e.Command == DefaultRemoveTabCommand)
            {
                e.CanExecute = true;
                e.Handled = true;
            }
            else if (e.Command == MoveTabCommand)
            {
                if (!(e.Parameter is DependencyObject))
                {
                    e.Handled = true;
                    e.CanExecute = false;
                    return;
                }

                var item = tabControl.ItemContainerGenerator.ItemFromContainer(e.Parameter as DependencyObject);
                if (tabControl.MoveTab != null)
                {
                    e.CanExecute = RoutedCommandHelper.InvokeCanExecute(tabControl.MoveTab, tabControl, item);
                }

                e.Handled = true;
            }
            else if (e.Command == DefaultMoveTabCommand)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            // This block runs after the add, remove and move branches for every command. It only
            // changes results for the four scroll commands.
            var iScrollInfo = tabControl.PART_IScrollInfo;
            if (iScrollInfo != null)
            {
                if (e.Command == ScrollTabLeft)
                {
                    // Horizontal scrolling is meaningless when the strip is docked left or right,
                    // where tabs stack vertically.
                    if (tabControl.TabStripPlacement == Dock.Left || tabControl.TabStripPlacement == Dock.Right)
                    {
                        e.CanExecute = false;
                    }
                    else
                    {
                        // The strip's offsets are zero or negative as it scrolls. Scrolling left
                        // is allowed while the hidden part to the right remains. Example: viewport
                        // 300, extent 500, offset 0 gives 300 < 500, so it is enabled. At offset
                        // -200, 300 + 200 = 500 is not less than 500, so it is disabled.
                        e.CanExecute = iScrollInfo.ViewportWidth - iScrollInfo.HorizontalOffset < iScrollInfo.ExtentWidth;
                    }

                    e.Handled = true;
                }
                else if (e.Command == ScrollTabDown)
                {
                    // Vertical scrolling applies only when the strip is docked left or right.
                    if (tabControl.TabStripPlacement == Dock.Top || tabControl.TabStripPlacement == Dock.Bottom)
                    {
                        e.CanExecute = false;
                    }
                    else
                    {
                        // This is the vertical counterpart of the ScrollTabLeft test, using height
                        // and VerticalOffset. Example: viewport 200, extent 350 and offset -150
                        // give 350, which is not less than 350, so it is disabled.
                        e.CanExecute = iScrollInfo.ViewportHeight - iScrollInfo.VerticalOffset < iScrollInfo.ExtentHeight;
                    }

                    e.Handled = true;
                }
                else if (e.Command == ScrollTabRight)
                {
                    if (tabControl.TabStripPlacement == Dock.Left || tabControl.TabStripPlacement == Dock.Right)
                    {
                        e.CanExecute = false;
                    }
                    else
                    {
                        // Scrolling right only becomes possible after a left scroll has made the
                        // offset negative. With the example above it is disabled at 0 and enabled
                        // at -200.
                        e.CanExecute = iScrollInfo.HorizontalOffset < 0;
                    }

                    e.Handled = true;
                }
                else if (e.Command == ScrollTabUp)
                {
                    if (tabControl.TabStripPlacement == Dock.Top || tabControl.TabStripPlacement == Dock.Bottom)
                    {
                        e.CanExecute = false;
                    }
                    else
                    {
                        // Scrolling up is enabled only once the offset has gone below zero.
                        e.CanExecute = iScrollInfo.VerticalOffset < 0;
                    }

                    e.Handled = true;
                }
            }
            else if (e.Command == ScrollTabLeft || e.Command == ScrollTabRight || e.Command == ScrollTabUp || e.Command == ScrollTabDown)
            {
                e.CanExecute = false;
                e.Handled = true;
            }
        }

        /// <summary>Gets or sets the iscrollable tab strip used for scrolling by the tabcontrol</summary>
        protected IScrollInfo PART_IScrollInfo { get; set; }

        /// <summary>
        /// Returns the IScroll implementation of the tab strip panel and uses it for scrolling and resizing
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The template must name an element PART_IScrollInfo that implements IScrollInfo.
            // Otherwise this is null and every scroll command is disabled.
            PART_IScrollInfo = this.GetTemplateChild("PART_IScrollInfo") as IScrollInfo;
        }

        /// <summary>Default add implementation throws an error because tabcontrol doesn't know how to create the logical item to add</summary>
        private void DoDefaultAdd()
        {
            // Executing the default add always throws. A screen that offers adding tabs must bind
            // AddTab to its own command.
            throw new NotImplementedException("ComponentTabControl cannot make any assumptions about the type of item to add, you must implment this logic with a command binding");
        }

        /// <summary>Default implementation removes tabs by removing them from the item source or from the item collection</summary>
        /// <param name="item">The item to remove</param>
        private void DoDefaultRemove(object item)
        {
            // Removing an item that is not present is a silent no-op.
            if (Items.Contains(item))
            {
                RemoveItemWithoutViolatingItemSource(item);
            }
        }

        /// <summary>Default implementation moves tabs by removing and then inserting them from the item source or from the item collection - does not respect sort but stuff else does</summary>
        /// <param name="e">The event describing the drag event</param>
        private void DoDefaultMove(TabMovedEventArgs e)
        {
            // Remove must come before insert. ToIndex is used as an index into the list after the
            // item has been taken out, and inserting first would leave a duplicate.
            RemoveItemWithoutViolatingItemSource(e.MoveItem);
            InsertItemWithoutViolatingItemSource(e.ToIndex, e.MoveItem);
        }

        /// <summary>
        /// A callback for after the items in the itemssource or the items collection have changed
        /// </summary>
        /// <param name="e">Arguments to the events</param>
        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);

            // Move the Selected Item to the last newly added item and also bring the tab item headers into view.
            if (e.NewItems != null && e.NewItems.Count > 0)
            {
                // Every added item with a container is selected in turn. After a multi-item add
                // the last such item ends up selected.
                foreach (var item in e.NewItems)
                {
                    if (item != null)
                    {
                        // The container can be null if the generator has not created it yet. In
                        // that case the item is neither selected nor scrolled to.
                        var container = this.ItemContainerGenerator.ContainerFromItem(item) as TabItem;
                        if (container != null)
                        {
                            container.BringIntoView();
                            // Setting SelectedItem after BringIntoView leaves the new tab both
                            // visible and active.
                            this.SelectedItem = item;
                        }
                    }
                }
            }
        }

        /// <summary>Gets or sets the AddTab command</summary>
        public ICommand AddTab
        {
            get { return (ICommand)GetValue(AddTabProperty); }
            set { SetValue(AddTabProperty, value); }
        }

        /// <summary>Gets or sets the Remove command</summary>
        public ICommand RemoveTab
        {
            get { return (ICommand)GetValue(RemoveTabProperty); }
            set { SetValue(RemoveTabProperty, value); }
        }

        /// <summary>Gets or sets the MoveTab command</summary>
        public ICommand MoveTab
        {
            get { return (ICommand)GetValue(MoveTabProperty); }
            set { SetValue(MoveTabProperty, value); }
        }

        /// <summary>Gets or sets the Visibility property that determines whether the tab strip is displayed(Visible) or hidden(Collapsed).</summary>
        public Visibility TabStripVisibility
        {
            get { return (Visibility)GetValue(TabStripVisibilityProperty); }
            set { SetValue(TabStripVisibilityProperty, value); }
        }

        /// <summary>Gets or sets the HeaderLayoutMode property that determines if a TabItem header displays a close button..</summary>
        public HeaderLayoutMode HeaderLayoutMode
        {
            get { return (HeaderLayoutMode)GetValue(HeaderLayoutModeProperty); }
            set { SetValue(HeaderLayoutModeProperty, value); }
        }

        /// <summary>Adds an item to the item source, or the collection of items if the item source is null.</summary>
        /// <param name="item">Item to add.</param>
        internal void AddItemWithoutViolatingItemSource(object item)
        {
            // Items can only be changed directly when ItemsSource is unset. Otherwise the change
            // goes through the source, and only if it is an IList. Other sources are left
            // unchanged.
            if (ItemsSource == null)
            {
                Items.Add(item);
            }
            else if (ItemsSource is IList)
            {
                (ItemsSource as IList).Add(item);
            }

            // The container may not exist yet right after adding. Bringing it into view is then
            // skipped.
            var container = ItemContainerGenerator.ContainerFromItem(item) as FrameworkElement;
            if (container != null)
            {
                container.BringIntoView();
            }
        }

        /// <summary>
        /// Removes an item from the item source or the collection of items if the item source is null
        /// </summary>
        /// <param name="item">The item to remove</param>
        internal void RemoveItemWithoutViolatingItemSource(object item)
        {
            // The same routing applies here as in AddItemWithoutViolatingItemSource.
            if (ItemsSource == null)
            {
                Items.Remove(item);
            }
            else if (ItemsSource is IList)
            {
                (ItemsSource as IList).Remove(item);
            }
        }

        /// <summary>
        /// Inserts an item into the item source, or the collection if the item source is null
        /// </summary>
        /// <param name="index">The index to insert into</param>
        /// <param name="item">The item to insert</param>
        internal void InsertItemWithoutViolatingItemSource(int index, object item)
        {
            // The index refers to positions in whichever collection receives the insert.
            if (ItemsSource == null)
            {
                Items.Insert(index, item);
            }
            else if (ItemsSource is IList)
            {
                (ItemsSource as IList).Insert(index, item);
            }
        }
    }
}
