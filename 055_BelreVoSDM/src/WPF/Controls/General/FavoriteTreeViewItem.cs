/*
 * A favorites tree item that adds opening with Return, moving by drag and drop, and focus on newly
 * added children. Every child container is another FavoriteTreeViewItem with the same Style, so
 * this behaviour repeats at each level. When a single child is added, the item remembers it and
 * expands; once the container generator reports its containers ready, that child's container gets
 * focus. A drag starts from a held left button once the pointer leaves the tolerance around the
 * press point. A drop on an item whose DataContext is a FavoriteDirectory moves the dragged node
 * under that directory.
 */
using BelreVo.SDM.WPF.ViewModels.Favorites;
using System;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using EvtaTra.Utilities;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class FavoriteTreeViewItem : TreeViewItem
    {
        #region PublicMembers

        public FavoriteTreeViewItem(Style targetStyle)
        {
            Style = targetStyle;
            // Stays subscribed for the item's lifetime. The handler does nothing unless
            // OnItemsChanged has left an item to focus.
            ItemContainerGenerator.StatusChanged += ItemContainerGeneratorOnStatusChanged;
        }

        #endregion

        #region OverridenMethods

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            // Only an Add of exactly one item is followed. Adding two items at once, or a reset
            // with no NewItems, focuses nothing.
            if (e.Action == NotifyCollectionChangedAction.Add
                && e.NewItems != null
                && e.NewItems.Count == 1)
            {
                _itemToFocusWhenContainerGenerated = e.NewItems[0];
                // Expanding makes the generator build child containers, and that build raises the
                // status change that focuses the item.
                IsExpanded = true;
            }
        }

        private void ItemContainerGeneratorOnStatusChanged(object sender, EventArgs eventArgs)
        {
            if (ItemContainerGenerator.Status == System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated)
            {
                if (_itemToFocusWhenContainerGenerated != null)
                {
                    TryActivateCurrentItemToFocusWhenContainerGenerated();
                }
            }
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new FavoriteTreeViewItem(Style);
        }

        private void TryActivateCurrentItemToFocusWhenContainerGenerated()
        {
            if (_itemToFocusWhenContainerGenerated == null)
            {
                return;
            }

            var favoriteTreeViewItem = ItemContainerGenerator
                .ContainerFromItem(_itemToFocusWhenContainerGenerated) as FavoriteTreeViewItem;
            if (favoriteTreeViewItem == null)
            {
                // The pending item stays set, so the next ContainersGenerated status tries the
                // focus again.
                return;
            }

            favoriteTreeViewItem.Focus();
            _itemToFocusWhenContainerGenerated = null;
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);

            if (e.Key != Key.Return)
            {
                return;
            }

            var favoriteEntry = DataContext as FavoriteEntry;
            if (favoriteEntry == null)
            {
                return;
            }

            favoriteEntry.OpenInNewTab();
        }

        protected override void OnDrop(DragEventArgs e)
        {
            base.OnDrop(e);

            // Set before any check, so every drop here reports no effect and stops routing to
            // ancestor items, whether or not the move happens.
            e.Effects = DragDropEffects.None;
            e.Handled = true;
  
            var targetDirectory = DataContext as FavoriteDirectory;
            if (targetDirectory == null)
            {
                return;
            }

            var favoriteObject = e.Data.GetData(typeof(FavoriteEntry)) ?? e.Data.GetData(typeof (FavoriteDirectory));
            if (favoriteObject == null)
            {
                return;
            }

            var favoriteTreeNode = favoriteObject as FavoriteTreeNode;
            if (favoriteTreeNode == null)
            {
                return;
            }

            // A node dropped on the directory that already holds it stays where it is.
            if (favoriteTreeNode.Parent == targetDirectory)
            {
                return;
            }

            favoriteTreeNode.Cut();
            targetDirectory.Paste();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            try
            {
                // An all-zero point means no left press is recorded, because OnMouseUp resets it
                // to zero. A press exactly at the screen origin reads the same as no press.
                if (e.LeftButton != MouseButtonState.Pressed
                    || _lastMouseDown.IsPointZero())
                {
                    return;
                }

                if (UIExtensions.GetAbsoluteMousePosition().IsDifferenceWithinTolerance(_lastMouseDown, TOLERANCE_ON_MOUSE_DOWN_MOVING))
                {
                    return;
                }

                // The DataContext itself is the drag payload, and OnDrop reads it back by type as
                // a FavoriteEntry or a FavoriteDirectory.
                DragDrop.DoDragDrop(this, DataContext, DragDropEffects.Move);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.ChangedButton == MouseButton.Left)
            {
                _lastMouseDown = UIExtensions.GetAbsoluteMousePosition();
            }
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.ChangedButton == MouseButton.Left)
            {
                _lastMouseDown = new Point();
            }
        }
        #endregion

        #region PrivateMembers

        /// <summary>
        /// Passed to the tolerance check between the press point and the current absolute mouse
        /// position.
        /// </summary>
        private const double TOLERANCE_ON_MOUSE_DOWN_MOVING = 5;

        private Point _lastMouseDown;
        private object _itemToFocusWhenContainerGenerated;
        #endregion
    }
}
