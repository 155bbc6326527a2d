/*
 * Lets a tree item offer its view model's draggable formula string as a copy drag-and-drop, and
 * open its source document. Each drag and cursor handler first checks IsDragAndDropEnabled, which
 * needs the DataContext to be an AuditTreeViewModelBase with a non-empty formula string; items
 * without one keep the normal cursor and cannot be dragged. The cursor is set app-wide through
 * Mouse.OverrideCursor: a hand on enter and on release, a folded hand on press, and cleared on
 * leave. Exceptions in every handler are logged rather than thrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for AuditTreeItemControl.xaml
    /// </summary>
    public partial class AuditTreeItemControl
    {
        public AuditTreeItemControl()
        {
            InitializeComponent();
        }

        private bool IsDragAndDropEnabled()
        {
            var vm = DataContext as AuditTreeViewModelBase;

            if (vm == null)
                return false;

            return !string.IsNullOrEmpty(vm.DraggableFqlFormula);
        }

        private void OnMouseEnter(object sender, MouseEventArgs e)
        {
            try
            {
                if (!IsDragAndDropEnabled())
                    return;

                Mouse.OverrideCursor = CustomCursors.HandCursor;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void OnMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (!IsDragAndDropEnabled())
                    return;
                // Puts back the open hand after the folded-hand cursor set on mouse down.
                Mouse.OverrideCursor = CustomCursors.HandCursor;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void OnMouseLeave(object sender, MouseEventArgs e)
        {
            try
            {
                if (!IsDragAndDropEnabled())
                    return;

                // Cleared only when dragging is enabled, which undoes the override set on enter;
                // an item without a formula leaves any existing override alone.
                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void DoDragAndDrop(object sender)
        {
            var sourceFrameworkElement = sender as DependencyObject;
            if (sourceFrameworkElement == null)
                return;

            var vm = DataContext as AuditTreeViewModelBase;
            if (vm == null)
                return;

            // The formula string is the drag data, offered only as a copy; WPF runs the drag
            // inside this call until it ends.
            DragDrop.DoDragDrop(sourceFrameworkElement, vm.DraggableFqlFormula, DragDropEffects.Copy);
        }

        private void DragDataMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (!IsDragAndDropEnabled())
                    return;
                Mouse.OverrideCursor = CustomCursors.FoldedHandCursor;

                DoDragAndDrop(sender);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Same as DragDataMouseDown, but it leaves the cursor as it is.
        /// </summary>
        private void Button_DragDataMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (!IsDragAndDropEnabled())
                    return;

                DoDragAndDrop(sender);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void Button_OnMouseButtonUp(object sender, RoutedEventArgs e)
        {
            try
            {
                var vm = DataContext as AuditTreeViewModelBase;
                if (vm == null)
                    return;

                // Unlike the drag handlers, this runs whether or not a formula exists; it passes a
                // null parameter and does not check CanExecute.
                vm.LaunchSourceDocument.Execute(null);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
