/*
 * Tree view for favorites that turns mouse and drag input into actions on the bound favorite
 * nodes. Selection changes and right-clicks write the chosen data item into SelectedEntry, and a
 * double-click on an item whose data is a FavoriteEntry runs EntryDoubleClickCommand with that
 * entry. A mouse press on blank area either commits a rename in progress or clears the selection.
 * A drop moves a dragged entry or directory under the directory bound as this control's
 * DataContext. Item containers are FavoriteTreeViewItem instances built from ItemContainerStyle.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
using BelreVo.SDM.WPF.ViewModels.Favorites;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class FavoriteTreeView : TreeView
    {
        /// <summary>
        /// Holds the data item last chosen by selection or right-click; the default is null.
        /// </summary>
        public static readonly DependencyProperty SelectedEntryProperty = DependencyProperty.Register(
            "SelectedEntry", typeof (object), typeof (FavoriteTreeView), new PropertyMetadata(default(object)));

        public static readonly DependencyProperty EntryDoubleClickCommandProperty = DependencyProperty.Register(
            "EntryDoubleClickCommand", typeof (ICommand), typeof (FavoriteTreeView),
            new PropertyMetadata(default(ICommand)));

        public object SelectedEntry
        {
            get { return GetValue(SelectedEntryProperty); }
            // InvalidateRequerySuggested makes WPF re-evaluate CanExecute for commands that depend
            // on the selection. It runs only for writes through this setter, such as those in
            // OnSelectedItemChanged and OnMouseRightButtonDown; a binding writes through SetValue
            // directly.
            set
            {
                SetValue(SelectedEntryProperty, value);
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public ICommand EntryDoubleClickCommand
        {
            get { return (ICommand) GetValue(EntryDoubleClickCommandProperty); }
            set { SetValue(EntryDoubleClickCommandProperty, value); }
        }

        protected override void OnMouseDoubleClick(MouseButtonEventArgs e)
        {
            base.OnMouseDoubleClick(e);

            // The click can land on any element inside an item's template, so the enclosing
            // TreeViewItem is looked up; clicks outside every item give null and are ignored.
            var source = TryGetTreeViewItemFromEventSource(e);

            if (source == null)
            {
                return;
            }

            OnTreeViewItemDoubleClicked(source);
        }

        protected override void OnMouseRightButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseRightButtonDown(e);

            var source = TryGetTreeViewItemFromEventSource(e);

            if (source == null)
            {
                return;
            }

            // We are going to mock selection to allow context menu display
            // once we hit inside the tree view item but the bounding box is
            // larger than the text box area such that the default right button
            // support won't work.

            source.IsSelected = true;
            // Setting IsSelected raises OnSelectedItemChanged only when the selection actually
            // changes, so this explicit write keeps SelectedEntry current even when the item was
            // already selected.
            SelectedEntry = source.DataContext;
        }

        private void OnTreeViewItemDoubleClicked(TreeViewItem source)
        {
            var dataContext = source.DataContext;

            if (dataContext == null)
            {
                Logger.LogWarning("Failed to obtain data context from tree view item.");
                return;
            }

            // Double-clicking a directory or any other kind of node does nothing here, so only
            // entries trigger the command.
            if (!(dataContext is FavoriteEntry))
            {
                return;
            }

            if (EntryDoubleClickCommand == null)
            {
                Logger.LogWarning("Double click command is nothing. SDM won't responde to the event.");
                return;
            }

            EntryDoubleClickCommand.Execute(dataContext);
        }

        /// <summary>
        /// Get the enclosing tree view item from routed event's
        /// original source.
        /// </summary>
        /// <param name="e"></param>
        /// <returns>The enclosing <see cref="TreeViewItem"/> if found, otherwise null</returns>
        private TreeViewItem TryGetTreeViewItemFromEventSource(RoutedEventArgs e)
        {
            // OriginalSource is the innermost element that was hit. A source that is not a
            // FrameworkElement, such as a Run inside a TextBlock, returns null instead of being
            // walked up.
            if (e.OriginalSource is TreeViewItem)
            {
                return e.OriginalSource as TreeViewItem;
            }

            var source = e.OriginalSource as FrameworkElement;

            if (source == null)
            {
                return null;
            }

            return source.TryFindParent<TreeViewItem>();
        }

        protected override void OnSelectedItemChanged(RoutedPropertyChangedEventArgs<object> e)
        {
            base.OnSelectedItemChanged(e);

            SelectedEntry = e.NewValue;
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new FavoriteTreeViewItem(ItemContainerStyle);
        }

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);

            try
            {
                if (e.OriginalSource is ScrollViewer)
                {
                    // Mouse event hit the outside of all tree view item
                    // If we are in text box editing mode, finish editing
                    OnMouseDownAtBlankArea();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void OnMouseDownAtBlankArea()
        {
            if (SelectedItem == null)
            {
                return;
            }

            var node = this.ContainerFromItem(SelectedItem);

            if (node == null)
            {
                Logger.LogWarning("Failed to get selected node from selected item.");
                return;
            }

            var selectedTreeNode = SelectedItem as FavoriteTreeNode;

            // The rename is committed only when the selected node is a FavoriteTreeNode that is in
            // edit mode and has an EditModeFinishedCommand. In every other case the press
            // deselects the item.
            if (selectedTreeNode != null && selectedTreeNode.EditModeFinishedCommand != null && selectedTreeNode.IsInEditMode)
            {
                // Must be editing  a tree node

                var textbox = node.TryFindVisualChild<TextBox>();

                if (textbox == null)
                {
                    // Shouldn't go in to this code path
                    Logger.LogWarning("Failed to obtain underlying editing textbox");
                    return;
                }

                // Finish editing
                selectedTreeNode.EditModeFinishedCommand.Execute(textbox.Text);
            }
            else
            {
                node.IsSelected = false;
            }
        }

        protected override void OnDrop(DragEventArgs e)
        {
            base.OnDrop(e);

            // Effects and Handled are set before any check, so every drop on this tree is consumed
            // here and reports no effect to the drag source, whether or not a move happens.
            e.Effects = DragDropEffects.None;
            e.Handled = true;

            var target = DataContext as FavoriteDirectory;

            if (target == null)
            {
                return;
            }

            // The data is tried first as a FavoriteEntry and then as a FavoriteDirectory, and the
            // result must also be a FavoriteTreeNode to be moved.
            var source = e.Data.GetData(typeof (FavoriteEntry)) ?? e.Data.GetData(typeof (FavoriteDirectory));

            if (source == null)
            {
                return;
            }

            var tadTreeNode = source as FavoriteTreeNode;

            if (tadTreeNode == null)
            {
                return;
            }

            // The underlying node already under target directory, do nothing.
            if (ReferenceEquals(tadTreeNode.Parent, target))
            {
                return;
            }

            // The move is carried out by cutting the dragged node and then pasting into the target
            // directory, in that order.
            tadTreeNode.Cut();
            target.Paste();
        }
    }
}
