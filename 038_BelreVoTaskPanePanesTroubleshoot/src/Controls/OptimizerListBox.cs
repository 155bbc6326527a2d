/*
 * A list box for optimizations whose rows never stay selected and do not react to mouse-enter.
 * Each row is an OptimizerListBoxItem, which drops the owning list's mouse capture after the base
 * left-press handling.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    public class OptimizerListBox : ListBox
    {
        protected override DependencyObject GetContainerForItemOverride() { return new OptimizerListBoxItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is OptimizerListBoxItem; }
        protected override void OnMouseEnter(MouseEventArgs e) { }
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            // Setting -1 removes every selection at once. The nested change event then sees -1
            // already set, so it ends.
            SelectedIndex = - 1;
        }
    }

    public class OptimizerListBoxItem : ListBoxItem
    {
        protected override void OnMouseEnter(MouseEventArgs e) { }
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            ItemsControl.ItemsControlFromItemContainer(this).ReleaseMouseCapture();
        }
    }
}
