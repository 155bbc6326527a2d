/*
 * Handles mouse, keyboard and drag-and-drop input for two trees, one of charts and one of
 * chartlists. Clicking chart headers builds a selection in SelectedItems, and moving the pointer
 * past the system drag threshold starts a copy drag of that whole selection. Pressing a draggable
 * chartlist entry and then moving starts a move drag of that single item. StartDrag records the
 * effect and sets _isDragging; the drag-over handlers on chartlist items use these to show whether
 * a drop is allowed, and the drop handler either adds the charts to an internal hierarchy or
 * reorders an item within its root chartlist. Group labels are renamed in place by swapping a
 * TextBlock for a TextBox inside the same DockPanel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.WelleDor.Formatter;
using DataObject = System.Windows.DataObject;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    /// <summary>
    /// Interaction logic for ChartlistEditorView.xaml
    /// </summary>
    public partial class ChartlistEditorView : UserControl
    {
        /// <summary>
        /// Charts chosen in the chart tree, in click order. It is the payload of a copy drag, and
        /// each entry's IsSelected is kept true while it is in the list.
        /// </summary>
        private readonly List<OnlineChartViewModel> SelectedItems;
        /// <summary>
        /// True from the start of StartDrag until ResetCustomControl. It stops a second drag from
        /// starting, and it makes the view ignore drops whose drag did not begin here.
        /// </summary>
        private bool _isDragging;
        /// <summary>
        /// Tree item pressed last that may start a drag. ResetCustomControl clears it, and so does
        /// every press in the chartlist tree.
        /// </summary>
        private TreeViewItem _draggedItem;
        /// <summary>
        /// Press position relative to the root element, compared against later pointer moves to
        /// detect the start of a drag.
        /// </summary>
        private Point _startPoint;
        /// <summary>
        /// Effect the current drag asked for. Drag-over reports it back when the target accepts the
        /// item.
        /// </summary>
        private DragDropEffects _effect;

        public ChartlistEditorView()
        {
            InitializeComponent();
            SelectedItems = new List<OnlineChartViewModel>();
        }

        #region Events

        /// <summary>
        /// A label TextBlock starts editing only on a double click, and only when its group is
        /// writable. A DataContext that is not an internal group passes the writable check, and a
        /// sender of any other type starts editing on any click.
        /// </summary>
        private void ChartlistInternalGroup_MouseLeftButtonHandler(object sender, MouseButtonEventArgs e)
        {
            // If event sender is TextBlock, make sure it is a writable chartlist to be able to change the name
            if (sender is TextBlock)
            {
                if (e.ClickCount != 2)
                    return;

                var chartlist = (sender as TextBlock).DataContext as ChartlistInternalGroupViewModel;
                if (chartlist != null && !chartlist.IsWritable)
                    return;
            }

            // The parent is expected to be a DockPanel holding both the TextBlock and its TextBox;
            // EditText ignores any other parent.
            var parentDockPanel = VisualTreeHelper.GetParent(sender as DependencyObject) as DockPanel;
            EditText(parentDockPanel, e);
        }

        private void InternalGroup_KeyUp(object sender, KeyEventArgs e)
        {
            // Return and Escape both end editing by clearing keyboard focus, which raises
            // LostFocus and swaps the TextBox back to the label.
            if (sender is TextBox)
            {
                if (e.Key == Key.Return)
                {
                    var tb = sender as TextBox;
                    FocusManager.SetFocusedElement(FocusManager.GetFocusScope(tb), null);
                    tb.MoveFocus(new TraversalRequest(FocusNavigationDirection.Last));
                }
                if (e.Key == Key.Escape)
                {
                    var tb = sender as TextBox;
                    var item = tb.DataContext as ChartlistInternalGroupViewModel;

                    if (item != null)
                    {
                        // The text is restored before focus leaves, so the box holds the original
                        // label when it loses focus and the typed value is discarded.
                        tb.Text = item.Label; // Restore original value 
                        FocusManager.SetFocusedElement(FocusManager.GetFocusScope(tb), null);
                        tb.MoveFocus(new TraversalRequest(FocusNavigationDirection.Last));
                    }
                }
            }
        }

        // When the TextBlock is clicked, show the TextBox to be edited and hide the TextBlock
        private void EditText(DockPanel dockPanel, MouseButtonEventArgs e)
        {
            if (dockPanel == null) return;

            // Every TextBox child is shown and focused with its text selected, so typing replaces
            // it. Every TextBlock child is hidden; Hidden keeps its layout space, so the row does
            // not shift.
            foreach (var item in dockPanel.Children)
            {
                if (item is TextBox)
                {
                    (item as TextBox).Visibility = Visibility.Visible;
                    var txtBoxValue = item as TextBox;
                    txtBoxValue.Focus();
                    txtBoxValue.SelectAll();
                }
                if (item is TextBlock)
                    (item as TextBlock).Visibility = Visibility.Hidden;
            }
            // Marks the click handled so handlers further along the route do not act on it.
            e.Handled = true;
        }

        // When the TextBox loses focus, show the TextBlock and hide the TextBox again
        private void InternalGroup_LostFocus(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox == null) return;

            var parent = VisualTreeHelper.GetParent(textBox) as DockPanel;
            if (parent == null) return;

            textBox.Visibility = Visibility.Hidden;

            // Only the first TextBlock in the panel is shown again.
            foreach (var item in parent.Children)
            {
                if (item is TextBlock)
                {
                    (item as TextBlock).Visibility = Visibility.Visible;
                    return;
                }
            }
        }

        private void AllChartsTree_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Any drag state left from an earlier press is cleared before the new selection is
            // worked out.
            ResetCustomControl();

            var item = sender as TreeViewItem;
            if (item == null) return;

            // A Ctrl-click toggles the clicked chart in the selection, and a plain click replaces
            // the selection with just that chart. A header that is not a chart leaves a Ctrl
            // selection unchanged and clears a plain one.
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                if (item.Header is OnlineChartViewModel)
                {
                    var headerChart = item.Header as OnlineChartViewModel;
                    if (SelectedItems.Contains(headerChart))
                    {
                        headerChart.IsSelected = false;
                        SelectedItems.Remove(headerChart);
                    }
                    else
                    {
                        SelectedItems.Add(headerChart);
                        // Example: with charts A and B selected, Ctrl-clicking C adds it and flags
                        // A, B and C as selected again. Ctrl-clicking B instead unflags and
                        // removes only B.
                        SelectedItems.ForEach(chart => chart.IsSelected = true);
                    }

                    // The press point is recorded even when a chart was just deselected, so a drag
                    // can still begin with the remaining selection.
                    _startPoint = e.GetPosition(null);
                    _draggedItem = item;
                }
            }
            else
            {
                SelectedItems.ForEach(chart => chart.IsSelected = false);
                SelectedItems.Clear();

                if (item.Header is OnlineChartViewModel)
                {
                    var headerChart = item.Header as OnlineChartViewModel;
                    SelectedItems.Add(headerChart);
                    headerChart.IsSelected = true;
                    _startPoint = e.GetPosition(null);
                    _draggedItem = item;
                }
            }           
        }

        private void AllChartsTree_MouseMove(object sender, MouseEventArgs e)
        {
            // A drag starts only when the left button is held and the pointer moves further than
            // the system minimum drag distance on either axis. With a threshold of 4, a 5-pixel
            // horizontal move starts it, while 3 pixels on both axes does not.
            if (e.LeftButton == MouseButtonState.Pressed && !_isDragging && SelectedItems.Count > 0)
            {
                Point position = e.GetPosition(null);

                if (Math.Abs(position.X - _startPoint.X) > SystemParameters.MinimumHorizontalDragDistance || 
                    Math.Abs(position.Y - _startPoint.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    // This drag offers Copy and carries the whole selection, not only the pressed
                    // item.
                    StartDrag(DragDropEffects.Copy, false);
                }
            }
        }

        private void AllChartlistsTree_MouseDown(object sender, MouseButtonEventArgs e)
        {
            var item = sender as TreeViewItem;
            // Cleared first, so a press on an item that cannot be dragged leaves no earlier item
            // to drag.
            _draggedItem = null;
            if (item == null) return;

            var viewModel = item.Header as TreeViewItemViewModel;
            if (viewModel != null && viewModel.IsDraggable)
            {
                _startPoint = e.GetPosition(null);
                _draggedItem = item;
            }
        }

        private void AllChartlistsTree_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed && !_isDragging && _draggedItem != null)
            {
                Point position = e.GetPosition(null);

                if (Math.Abs(position.X - _startPoint.X) > SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(position.Y - _startPoint.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    // Chartlist entries are moved, so this drag offers Move.
                    StartDrag(DragDropEffects.Move, true);
                }
            }
        }

        private void StartDrag(DragDropEffects effects, bool fromChartlist)
        {
            _effect = effects;
            _isDragging = true;
            DataObject dataObject;

            if (fromChartlist)
            {
                // Only internal chartlist items can be dragged from the chartlist tree. Any other
                // draggable header ends without a drag, and the flag is reset.
                if (_draggedItem == null || !(_draggedItem.Header is ChartlistInternalItemViewModel))
                {
                    _isDragging = false;
                    return;
                }

                dataObject = new DataObject("ChartlistItem", _draggedItem.Header as TreeViewItemViewModel);
            }
            else
            {
                if (_draggedItem == null || SelectedItems.Count <= 0)
                {
                    _isDragging = false;
                    return;
                }

                // The list itself goes into the data object, under the same format name the drop
                // handler reads first.
                dataObject = new DataObject("SelectedItems", SelectedItems);
            }     

            // DoDragDrop blocks until the drop completes or is cancelled. The drop handler
            // therefore runs before the reset below, and the reset clears state however the drag
            // ended.
            DragDrop.DoDragDrop(_draggedItem, dataObject, effects);

            ResetCustomControl();
        }

        /// <summary>
        /// Runs while the pointer is over a chartlist tree item. The target's AllowDropType decides
        /// whether the dragged item fits, PossibleDrop flags the target for display, and the effect
        /// becomes _effect or None.
        /// </summary>
        private void AllChartlists_OnDragEvent(object sender, DragEventArgs e)
        {
            var item = sender as TreeViewItem;
            if (item == null || _draggedItem == null) return;

            var treeViewItem = _draggedItem.Header as TreeViewItemViewModel;
            var selectedChartlistItem = item.Header as TreeViewItemViewModel;
            if (treeViewItem == null || selectedChartlistItem == null) return;

            var isDroppable = selectedChartlistItem.AllowDropType(treeViewItem);
            selectedChartlistItem.PossibleDrop = isDroppable;
            e.Effects = isDroppable ? _effect : DragDropEffects.None;

            // When an internal item is held over a chartlist other than its own root, the event is
            // marked handled, so handlers on ancestor items do not override the effect set here.
            if (treeViewItem is ChartlistInternalItemViewModel && selectedChartlistItem is OnlineChartlistViewModel &&
                (treeViewItem as ChartlistInternalItemViewModel).GetRootChartlist() != selectedChartlistItem)
            {
                e.Handled = true;
            }
        }

        private void AllChartlists_OnDragLeave(object sender, DragEventArgs e)
        {
            var item = sender as TreeViewItem;
            if (item == null) return;

            var selectedChartlistItem = item.Header as TreeViewItemViewModel;
            if (selectedChartlistItem == null) return;

            selectedChartlistItem.PossibleDrop = false;
        }

        private void AllChartlistsTree_OnDrop(object sender, DragEventArgs e)
        {
            // Drops whose drag did not start in this view are ignored. State is reset before the
            // data is read because the drag is over either way.
            if (!_isDragging) return;
            ResetCustomControl();

            var item = sender as TreeViewItem;
            if (item == null) return;

            var selectedChartlistItem = item.Header as TreeViewItemViewModel;
            if (selectedChartlistItem == null) return;
            selectedChartlistItem.PossibleDrop = false;

            var data = e.Data.GetData("SelectedItems");
            
            // Chart selections are tried first. They are added only when the target is an internal
            // hierarchy; on any other target they do nothing but still end the handler.
            if (data != null && data is IEnumerable<OnlineChartViewModel>)
            {
                if (selectedChartlistItem is ChartlistInternalHierarchy)
                    (selectedChartlistItem as ChartlistInternalHierarchy).AddCharts(data as IEnumerable<OnlineChartViewModel>);

                return;
            }

            data = e.Data.GetData("ChartlistItem");
            
            if (data != null && data is ChartlistInternalItemViewModel)
            {
                var droppedChartlistInternal = data as ChartlistInternalItemViewModel;
                // The dragged item's root chartlist performs the reorder, given the item and the
                // target it was dropped on.
                droppedChartlistInternal.GetRootChartlist().ReorderInternalItem(droppedChartlistInternal, selectedChartlistItem);
            }
        }

        /// <summary>
        /// Returns the view to idle: no drag running, nothing to drag, the default cursor and no
        /// effect. It is called before each chart press, after every drag and at the start of each
        /// drop.
        /// </summary>
        private void ResetCustomControl()
        {
            _isDragging = false;
            _draggedItem = null;
            Cursor = Cursors.Arrow;
            _effect = DragDropEffects.None;
        }
    }

    #endregion

}
