/*
 * A list box for statistics where a selection never sticks and hovering does nothing. Rows are
 * StatisticsListBoxItem containers, which release the list's mouse capture once the base
 * left-press handling finishes.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    public class StatisticsListBox : ListBox
    {
        protected override DependencyObject GetContainerForItemOverride() { return new StatisticsListBoxItem(); }
        protected override bool IsItemItsOwnContainerOverride(object item) { return item is StatisticsListBoxItem; }
        protected override void OnMouseEnter(MouseEventArgs e) { }
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            // The selection is cleared immediately; the follow-up event finds the index already at
            // -1 and stops.
            SelectedIndex = - 1;
        }
    }

    public class StatisticsListBoxItem : ListBoxItem
    {
        protected override void OnMouseEnter(MouseEventArgs e) { }
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            ItemsControl.ItemsControlFromItemContainer(this).ReleaseMouseCapture();
        }
    }
}
