/*
 * A behavior that makes PageUp and PageDown on a grouped Selector move the selection to the first
 * item of the previous or next group. On each key press it gathers the generated item containers
 * and finds the GroupItem above each one. It drops duplicate groups and groups whose text contains
 * "Hidden", then picks a neighbouring group, wrapping around at the ends. Only items that
 * currently have generated containers are considered.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Controls;
    using System.Collections.Generic;
    using System.Windows.Interactivity;
    using System.Windows.Controls.Primitives;

    /// <summary>
    /// Determines if ListBoxGroup panels should scroll by item or group.
    /// </summary>
    /// <remarks>
    /// If this reference is shared between two controls (for example, a ListBox
    /// and a ListView), it happens to be using <see cref="WpfTreeTraversal.FindVisualParent{T}"/> on 
    /// things that may be shared too, in this case it isn't a problem because
    /// we are traversing up the tree and looking for different element types,
    /// 'ListBoxItem' and 'ListViewItem', but if something else is shared
    /// in the tree, it may cause issues.
    /// </remarks>
    internal class ScrollByGroupBehavior : 
        Behavior<Selector>
    {
        protected override void OnAttached()
        {
            // PreviewKeyDown tunnels, so these keys reach the behavior before the Selector's own
            // KeyDown handling.
            this.AssociatedObject.PreviewKeyDown += this.AssociatedObject_KeyDown;
        }

        protected override void OnDetaching()
        {
            // Detaches the same handler that OnAttached added, so the Selector no longer calls
            // into this behavior.
            this.AssociatedObject.PreviewKeyDown -= this.AssociatedObject_KeyDown;
        }

        private void AssociatedObject_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.PageUp:
                    this.ScrollOneGroup(scrollUp: true);
                    // Marking the event handled suppresses the default paging for these two keys.
                    // All other keys pass through untouched.
                    e.Handled = true;
                    break;
                case Key.PageDown:
                    this.ScrollOneGroup(scrollUp: false);
                    e.Handled = true;
                    break;
            }
        }

        private void ScrollOneGroup(bool scrollUp)
        {
            // Null when the selected item has no generated container.
            DependencyObject selectedContainer = this.AssociatedObject.ItemContainerGenerator.ContainerFromItem(this.AssociatedObject.SelectedItem);
            GroupItem selectedContainerGroup = WpfTreeTraversal.FindVisualParent<GroupItem>(selectedContainer); 
            // This is a deferred query, so the ToList below and each FirstOrDefault enumerate it
            // again with fresh container lookups.
            IEnumerable<DependencyObject> allContainers = this.AssociatedObject.Items
                .OfType<object>()
                .Select(item => this.AssociatedObject.ItemContainerGenerator.ContainerFromItem(item))
                .Where(container => container != null);
            // Groups appear in item order, with one entry per distinct GroupItem.
            List<GroupItem> groups = allContainers
                .Select((ic) => WpfTreeTraversal.FindVisualParent<GroupItem>(ic))
                .Distinct()
                .Where(g => !g.ToString().Contains("Hidden"))
                .ToList();

            if (selectedContainer == null)
            {
                // With nothing selected, PageUp selects the first item of the last group and
                // PageDown the first item of the first group.
                GroupItem lastGroup = scrollUp ? groups.LastOrDefault() : groups.FirstOrDefault();
                DependencyObject firstLastItemFromGroup = allContainers.FirstOrDefault(ic => WpfTreeTraversal.FindVisualParent<GroupItem>(ic) == lastGroup);

                if (firstLastItemFromGroup != null)
                {
                    this.AssociatedObject.SelectedItem = this.AssociatedObject.ItemContainerGenerator.ItemFromContainer(firstLastItemFromGroup);
                }
            }
            else
            {
                // Moving past either end wraps to the other end, and the first item of the chosen
                // group becomes the selection.
                GroupItem nextGroup = scrollUp ? ItemBefore(groups, selectedContainerGroup) : ItemAfter(groups, selectedContainerGroup);
                DependencyObject firstItemFromNextGroup = allContainers.FirstOrDefault(ic => WpfTreeTraversal.FindVisualParent<GroupItem>(ic) == nextGroup);

                if (firstItemFromNextGroup != null)
                {
                    this.AssociatedObject.SelectedItem = this.AssociatedObject.ItemContainerGenerator.ItemFromContainer(firstItemFromNextGroup);
                }
            }
        }

        /// <summary>
        /// Example: for the list [A, B, C], item A gives C and item B gives A. An item not in the
        /// list gives the last entry, or the default value when the list is empty.
        /// </summary>
        private static T ItemBefore<T>(IList<T> list, T item)
        {
            if (!list.Contains(item))
            {
                return list.LastOrDefault();
            }

            int index = list.IndexOf(item);

            int previousIndex = (index - 1) >= 0 ? (index - 1) : list.Count - 1;
            return list[previousIndex];
        }

        /// <summary>
        /// Example: for the list [A, B, C], item C gives A. An item not in the list gives the first
        /// entry, or the default value when the list is empty.
        /// </summary>
        private static T ItemAfter<T>(IList<T> list, T item)
        {
            if (!list.Contains(item))
            {
                return list.FirstOrDefault();
            }

            int index = list.IndexOf(item);

            int nextIndex = (index + 1) <= list.Count - 1 ? (index + 1) : 0;

            return list[nextIndex];
        }
    }
}
