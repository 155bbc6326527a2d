using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Interaction logic for PanesControl.xaml
    /// </summary>
    public partial class PanesControl : IDisposable
    {
        private AllPanesViewModel.HeaderMode _headerMode;
        private AllPanesViewModel _apvm;
        private TabItem _draggedItem;
        private bool _isDragging;
        private bool _isInvalidDrag;
        private BrowserTabFocusFix _browserTabFocusFix;

        /// <summary>
        /// Sets or gets loader
        /// </summary>
        public PaneLoaderBase Loader { get; set; }

        /// <summary>
        /// Gets all panes view model
        /// </summary>
        public AllPanesViewModel AllPanes => _apvm;

        /// <summary>
        /// Initializes a new instance of the PanesControl class
        /// </summary>
        public PanesControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Initializes a new instance of the PanesControl class
        /// </summary>
        /// <param name="loader">Pane loader</param>
        /// <param name="headerMode">Header Mode</param>
        public PanesControl(PaneLoaderBase loader, AllPanesViewModel.HeaderMode headerMode)
        {
            InitializeComponent();
            Init(loader, headerMode);
            _browserTabFocusFix = new BrowserTabFocusFix(this, sidebarTabs);
        }

        /// <summary>
        /// Initializes the control
        /// </summary>
        /// <param name="loader">Pane loader</param>
        /// <param name="headerMode">Header Mode</param>
        public void Init(PaneLoaderBase loader, AllPanesViewModel.HeaderMode headerMode)
        {
            _headerMode = headerMode;
            Loader = loader;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (DataContext == null)
                {
                    // A view model is only created when no DataContext was supplied from outside.
                    _apvm = new AllPanesViewModel(Loader, _headerMode, Resources);
                    DataContext = _apvm;
                }
                else
                {
                    _apvm = DataContext as AllPanesViewModel;
                }
                // If a DataContext was supplied, it is used as the view model when it is one.
                if (_apvm != null)
                {
                    _apvm.PropertyChanged += DataContextPropertyChanged;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error on Activate", ex);
            }
        }

        /// <summary>
        /// Handles the sidebar surface becoming visible
        /// </summary>
        public void Activated()
        {
            _apvm?.Activate();
        }

        /// <summary>
        /// Handles the sidebar surface becoming inactive
        /// </summary>
        public void Deactivated()
        {
            _apvm?.Deactivate();
        }

        /// <summary>
        /// Handles the sidebar surface being enabled
        /// </summary>
        public void Enabled()
        {
            IsEnabled = true;
            _apvm?.Enable();
        }

        /// <summary>
        /// Handles the sidebar surface being disabled
        /// </summary>
        public void Disabled()
        {
            IsEnabled = false;
            _apvm?.Disable();
        }

        /// <summary>
        /// Releases the resources on the pane nanager
        /// </summary>
        public void Dispose()
        {
            if (_apvm != null)
            {
                _apvm.Dispose();
            }
        }

        private void SelectedTabChanged(object sender, SelectionChangedEventArgs e)
        {
            this.HandleTabChange(e);
            // Deferred so the view model index is synced after WPF finishes the selection change.
            this.Dispatcher.BeginInvoke((Action)UpdateTabSelection);
        }

        private void HandleTabChange(SelectionChangedEventArgs e)
        {
            try
            {
                // Source pane - teh tab with active state for navigation
                if (_apvm != null)
                {
                    // Only the first removed and added items are used; non-DelayLoadPaneViewModel
                    // items yield -1 and skip the fix.
                    var removedPane = e.RemovedItems.Count > 0 ? e.RemovedItems[0] as DelayLoadPaneViewModel : null;
                    var removedIndex = removedPane == null ? -1 : _apvm.AllPanes.IndexOf(removedPane);
                    
                    // Destination Pane - the tab after navigation
                    var addedPane = e.AddedItems.Count > 0 ? e.AddedItems[0] as DelayLoadPaneViewModel : null;
                    var addedIndex = addedPane == null ? -1 : _apvm.AllPanes.IndexOf(addedPane);

                    if (removedPane != null && addedPane != null && removedIndex != addedIndex)
                    {
                        TPLogger.Debug($"from ({removedPane?.ID ?? "null"} {removedIndex})"
                                       + $" to ({addedPane?.ID ?? "null"} {addedIndex})");
                        _browserTabFocusFix.MaybeClearFocus(removedPane, addedPane);                        
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Debug("Error deploying browser focus fix: " + ex.Message);
            }

        }

        private void DataContextPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                if (e.PropertyName == "SelectedPaneIndex")
                {
                    if (_apvm == null)
                    {
                        return;
                    }
                    // The inequality guard keeps this handler and UpdateTabSelection from feeding
                    // each other endlessly.
                    if (sidebarTabs.SelectedIndex != _apvm.SelectedPaneIndex)
                    {
                        sidebarTabs.SelectedIndex = _apvm.SelectedPaneIndex;
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void UpdateTabSelection()
        {
            try
            {
                if (_apvm == null)
                {
                    return;
                }
                if (_apvm.SelectedPaneIndex != sidebarTabs.SelectedIndex)
                {
                    _apvm.SelectedPaneIndex = sidebarTabs.SelectedIndex;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void MouseDown_OnHandler(object sender, MouseButtonEventArgs e)
        {
            // TPRD-2048 - Close a Tab by Middle-Clicking it
            if (e.ChangedButton == MouseButton.Middle && e.ButtonState == MouseButtonState.Pressed)
            {
                // Panes are matched by ID ignoring case; closing only hides the pane by setting
                // Visible to false.
                var paneId = ((sender as TabItem)?.DataContext as PaneViewModel)?.ID;
                var targetPane = AllPanes.AllPanes?.FirstOrDefault(
                    pane => string.Equals(pane.ID, paneId, StringComparison.OrdinalIgnoreCase));
                if (targetPane != null)
                {
                    targetPane.Visible = false; 
                }
            }
        }

        // TPRD-12245 - drag-and-drop reorder of sidebar tabs
        private void SidebarTabs_OnDrop(object sender, DragEventArgs e)
        {
            if (!AllPanes.AllowDragAndDrop)
            {
                return;
            }

            var draggedPane = _draggedItem?.DataContext as PaneViewModel;
            if (draggedPane == null) { return; }

            if (!(sender is TabControl targetTabControl)) { return; }

            // initialize the item we are dropping before
            var insertBefore = e.GetPosition(targetTabControl);
            var insertAt = -1;
            double cumulativeWidth = 0;
            // Snapshot of the order before the move, so indices below refer to the list as it was.
            var originalTabOrder = AllPanes.AllPanes.ToList();

            // loop over all tabs to compute the approximate drop index between tabs
            // subtract half the total width from the mouse position so that drop represents the
            // beginning of the tab being hovered over
            for (int i = 0; i < targetTabControl.Items.Count; i++)
            {
                var tabItem = targetTabControl.ItemContainerGenerator.ContainerFromIndex(i) as TabItem;
                if (tabItem == null) { continue; }

                var bounds = tabItem.TransformToAncestor(targetTabControl)
                            .TransformBounds(new Rect(0, 0, tabItem.ActualWidth, tabItem.ActualHeight));

                cumulativeWidth += bounds.Width;

                // A drop lands before tab i once the pointer is left of that tab's midpoint; with
                // tabs 100 wide, X 120 gives index 1.
                if (insertBefore.X < cumulativeWidth - (bounds.Width / 2.0))
                {
                    insertAt = i;
                    break;
                }
            }

            // if insertAt is still -1, we are dropping outside the valid TabControl range so we shuld append to the end
            if (insertAt == -1)
            {
                // Past the last midpoint the drop appends, using the count as the index.
                insertAt = originalTabOrder.Count;
            }

            int oldIndex = originalTabOrder.IndexOf(draggedPane);

            // shift the new target position future down one if the source index is smaller than the target index
            // this is to compensate for the target tab get removed before the drop happens
            if (oldIndex < insertAt)
            {
                // Moving tab 0 to insert before 3 ends at index 2, since removing it shifts later
                // tabs left.
                insertAt--;
            }

            // short-circuit if there is no change to the resulting tab order
            if (oldIndex == insertAt)
            {
                return;
            }

            // this defered tab move is necessary as internal WPF code conlicted with the MoveItem call on the drop
            Dispatcher.CurrentDispatcher.BeginInvoke(new Action(() =>
            {
                // Drag state is only reset here, so an early return above leaves _isDragging and
                // _draggedItem set.
                AllPanes.AllPanes.Move(oldIndex, insertAt);
                AllPanes.SelectedPaneIndex = insertAt;

                _isDragging = false;
                _draggedItem = null;
                _isInvalidDrag = false;
                // Order is saved only after the move, so the saved order matches what is shown.
                AllPanes.SaveCurrentTabOrder();
            }), DispatcherPriority.Render);
        }

        // when we drag over a TabItem, we cannot drop unless the AllPanes.AllowDragAndDrop is true
        // and the dragged item is a DelayLoadPaneViewModel or a PaneViewModel
        private void SidebarTabs_OnPreviewDragOver(object sender, DragEventArgs e)
        {
            var paneControl = (sender as TabControl) ?? UIHelper.FindVisualParent<TabControl>(sender as DependencyObject);         
            if (paneControl == null || !AllPanes.AllowDragAndDrop)
            {
                // we are not allowed to drop tabs but we borrow the `_isInvalidDrag` flag to figure out the cursor shape
                _isInvalidDrag = true;
                e.Effects = DragDropEffects.None;
                e.Handled = true;
                return;
            }

            // Only pane view models can be dropped; any other data shows no-drop.
            if (e.Data.GetDataPresent(typeof(DelayLoadPaneViewModel)) || e.Data.GetDataPresent(typeof(PaneViewModel)))
            {
                _isInvalidDrag = false;
                e.Effects = DragDropEffects.Move;
            }
            else
            {
                _isInvalidDrag = true;
                e.Effects = DragDropEffects.None;
            }
            e.Handled = true;
        }

        private void TabItem_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // Drag starts only after a left press on a tab recorded _draggedItem.
            if (!_isDragging || e.LeftButton != MouseButtonState.Pressed || _draggedItem == null) { return; }
            if (!(sender is TabItem sourceTabItem)) { return; }

            // start drag by adding the sourceTabItem DelayLoadPaneViewModel to the data being dragged - calling DoDragDrop
            if (sourceTabItem.DataContext is DelayLoadPaneViewModel pane)
            {
                // DoDragDrop blocks until the drop or cancel completes.
                DragDrop.DoDragDrop(sourceTabItem, pane, DragDropEffects.Move);
            }
        }

        // preview the MouseDown event that will trigger the drag (first event in the chain)
        private void TabItem_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (!(sender is TabItem sourceTabItem)) { return; }

            _draggedItem = sourceTabItem;
            // Pressing any tab arms dragging, even when drag and drop is disallowed; the drop
            // handler checks that again.
            _isDragging = true;
        }

        // show cursor to indicate dragging only on available tabs
        private void SidebarTabs_OnGiveFeedback(object sender, GiveFeedbackEventArgs e)
        {
            if (_isInvalidDrag || !AllPanes.AllowDragAndDrop)
            {
                e.UseDefaultCursors = false;
                Mouse.SetCursor(Cursors.No);
            }
            else
            {
                e.UseDefaultCursors = true;
            }

            e.Handled = true;
        }

        private void SidebarTabs_OnDragLeave(object sender, DragEventArgs e)
        {
            // Resetting on leave lets the cursor return to normal outside the tab strip.
            _isInvalidDrag = false;
            e.Handled = true;
        }

        // contex menu only opens on top left + button 
        private void PlusButton_Click(object sender, RoutedEventArgs e)
        {
            if (!(sender is Button plusButton) || plusButton.ContextMenu == null)
            {
                return;
            }

            // Opening the menu by code needs an explicit target, since no right-click supplied
            // one.
            plusButton.ContextMenu.PlacementTarget = plusButton;

            // fixes placement where the contex menu would open up on top of the button
            plusButton.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
            plusButton.ContextMenu.IsOpen = true;
        }
    }
}
