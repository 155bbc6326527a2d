namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    using System;
    using System.Diagnostics.Contracts;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;

    public static class TreeViewHelper
    {
        /// <summary>
        /// Selects a data item anywhere in the tree, expanding ancestors as needed. The item is
        /// matched by reference.
        /// </summary>
        public static void SelectItem(this TreeView treeView, object item)
        {
            ExpandAndSelectItem(treeView, item);
        }

        /// <summary>
        /// Returns true when the item was found synchronously. A pending asynchronous search still
        /// returns false.
        /// </summary>
        private static bool ExpandAndSelectItem(ItemsControl parentContainer, object itemToSelect)
        {
            // Iterate through the current collection of items to find the target.
            foreach (var item in parentContainer.Items)
            {
                // Containers exist only for realized items, so an item without a container cannot
                // be selected at this level.
                var currentContainer = parentContainer.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;

                // If the current item is the one we're looking for, then select it.
                if (item == itemToSelect && (currentContainer != null))
                {
                    currentContainer.IsSelected = true;
                    currentContainer.BringIntoView();
                    currentContainer.Focus();
                    return true;
                }
            }

            // If we didn't find the item to select, iterate through the current collection of items looking for expandable items.
            foreach (var currentiteml1 in parentContainer.Items)
            {
                var currentContainer = parentContainer.ItemContainerGenerator.ContainerFromItem(currentiteml1) as TreeViewItem;

                // This container can be expanded.
                if (currentContainer != null && currentContainer.Items.Count > 0)
                {
                    // Before expanding, remember the old expansion state.
                    var oldExpandState = currentContainer.IsExpanded;

                    // Force the item to expand so we can continue looking through it.
                    currentContainer.IsExpanded = true;

                    // If the containers in the item we're expanding have not been created yet, then we can't search them yet,
                    // so we attach to the status changed event, and continue the search in the event handler.
                    if (currentContainer.ItemContainerGenerator.Status != GeneratorStatus.ContainersGenerated)
                    {
                        EventHandler eh = null;
                        eh = delegate
                             {
                                 // Once the containers have been generated for the item, continue our search with the current container.
                                 if (currentContainer.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
                                 {
                                     // After an asynchronous search, the branch stays expanded
                                     // only if the item was found in it. The original expansion
                                     // state is not restored here.
                                     currentContainer.IsExpanded = ExpandAndSelectItem(currentContainer, itemToSelect);
                                     currentContainer.ItemContainerGenerator.StatusChanged -= eh;
                                 }
                             };

                        currentContainer.ItemContainerGenerator.StatusChanged += eh;
                    }
                    else // Containers are done generating, so search the current container.
                    {
                        // If the item isn't found in the current container, collapse current container and continue to search for the item.
                        if (!ExpandAndSelectItem(currentContainer, itemToSelect))
                            currentContainer.IsExpanded = oldExpandState;
                        else
                            return true;
                    }
                }
            }
            return false;
        }
    }
}
