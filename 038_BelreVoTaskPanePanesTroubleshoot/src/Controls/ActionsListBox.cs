/*
 * A list box whose rows never stay selected and ignore mouse-enter. ActionsListBox makes every row
 * an ActionsListBoxItem, and each item gives up the list's mouse capture after the base left-press
 * handling has run.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    public class ActionsListBox : ListBox
    {
        protected override DependencyObject GetContainerForItemOverride() { return new ActionsListBoxItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is ActionsListBoxItem; }
        protected override void OnMouseEnter(MouseEventArgs e) { }
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            // Resetting to -1 undoes any selection right after it is made. The nested change this
            // raises finds the index already at -1, so it stops there.
            SelectedIndex = - 1;
        }
    }

    public class ActionsListBoxItem : ListBoxItem
    {
        protected override void OnMouseEnter(MouseEventArgs e) { }
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            ItemsControl.ItemsControlFromItemContainer(this).ReleaseMouseCapture();
        }
    }
}
