/*
 * Supplies a list box whose item containers are always FormulaListBoxItem, so every formula row
 * gets the mouse handling defined below. Selection changes in FormulaListBox are copied into each
 * FormulaDefinitionViewModel's IsSelected flag. A FormulaListBoxItem can divert a mouse press to
 * its view model's custom-formula command, and it releases the list's mouse capture after a left
 * click.
 */
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Lib;
using System;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public class FormulaListBox : ListBox
    {
        /// <summary>
        /// Every generated container is a FormulaListBoxItem, so the preview mouse handler below is
        /// attached to each row.
        /// </summary>
        protected override System.Windows.DependencyObject GetContainerForItemOverride()
        {
            return new FormulaListBoxItem();
        }

        /// <summary>
        /// Items that are already FormulaListBoxItem instances are used directly instead of being
        /// wrapped in a new container.
        /// </summary>
        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is FormulaListBoxItem;
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            // Newly selected view models are flagged as selected; items of any other type are
            // skipped.
            foreach (object obj in e.AddedItems)
            {
                FormulaDefinitionViewModel vm = obj as FormulaDefinitionViewModel;
                if (vm != null)
                    vm.IsSelected = true;
            }
            // Deselected view models are cleared the same way, keeping IsSelected in step with the
            // list's selection.
            foreach (object obj in e.RemovedItems)
            {
                FormulaDefinitionViewModel vm = obj as FormulaDefinitionViewModel;
                if (vm != null)
                    vm.IsSelected = false;
            }
        }

    }

    /// <summary>
    /// This override is used to make the formula context menu work.
    /// </summary>
    public class FormulaListBoxItem : ListBoxItem
    {
        public FormulaListBoxItem()
        {
            // PreviewMouseDown tunnels for any mouse button, so this handler sees left, right and
            // middle presses before the item processes them.
            this.PreviewMouseDown += new System.Windows.Input.MouseButtonEventHandler(FormulaListBoxItem_PreviewMouseDown);
        }

        private void FormulaListBoxItem_PreviewMouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            try
            {
                FormulaDefinitionViewModel vm = this.DataContext as FormulaDefinitionViewModel;

                if (vm == null) return;

                if (vm.ShouldShowCustomFormulaContextMenu)
                {
                    // The item itself is passed as the command parameter, and marking the event
                    // handled stops the item's normal press handling for this click.
                    vm.UseCustomFormulaDefinitionCommand.Execute(this);

                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Overriding without calling base leaves ListBoxItem's own mouse-enter handling switched
        /// off for these rows.
        /// </summary>
        protected override void OnMouseEnter(System.Windows.Input.MouseEventArgs e)
        {

        }

        [System.Diagnostics.DebuggerStepThrough]
        protected override void OnMouseLeftButtonDown(System.Windows.Input.MouseButtonEventArgs e)
        {
            try
            {
                // After the base class processes the left click, the owning items control releases
                // any mouse capture it holds. An InvalidOperationException is swallowed silently,
                // and any other exception is logged.
                base.OnMouseLeftButtonDown(e);
                ItemsControl itemsControl = ItemsControl.ItemsControlFromItemContainer(this);
                itemsControl.ReleaseMouseCapture();
            }
            catch (InvalidOperationException)
            {}
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }


}
