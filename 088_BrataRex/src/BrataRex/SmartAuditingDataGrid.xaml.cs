/*
 * Extends DataGrid so that Enter is not processed by the grid and focus given to the grid itself
 * passes to a cell of the selected row. It also lets row and cell containers be looked up for
 * keyboard navigation. When the grid gets focus with rows present, it selects row 0 if needed and
 * focuses that row's first tab-stop cell. SelectedRow, GetCell and FindFirstTabStopCell are also
 * used by the Tab handling in SmartAuditingBase. Cell lookup walks the visual tree for the row's
 * cell presenter, applying the row template or scrolling when containers have not been generated
 * yet.
 */
using EvtaTra.Utilities;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace BrataRex
{
    /// <summary>
    /// Interaction logic for SmartAuditingDataGrid.xaml
    /// </summary>
    public partial class SmartAuditingDataGrid : DataGrid
    {
        public SmartAuditingDataGrid()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Enter returns before base processing, so the grid's built-in Enter handling, such as
        /// moving to the next row, does not happen and the selection stays put.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    return;
                }

                base.OnKeyDown(e);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// IsFocused is true only when the grid element itself, not a cell, has focus, so this
        /// passes that focus on to a cell. An empty grid keeps focus on itself.
        /// </summary>
        protected override void OnGotFocus(RoutedEventArgs e)
        {
            try
            {
                base.OnGotFocus(e);

                if (IsFocused && Items.Count > 0)
                {
                    if (SelectedIndex == -1)
                    {
                        SelectedIndex = 0;
                    }

                    FocusSelectedDataGridCell();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void FocusSelectedDataGridCell()
        {
            try
            {
                if (SelectedIndex < 0)
                {
                    return;
                }

                // Rows outside the realized area have no container, and then no cell is focused.
                var container = ItemContainerGenerator.ContainerFromIndex(SelectedIndex) as DataGridRow;

                if (container == null)
                {
                    return;
                }

                // Focus the first column that is a tab stop.
                FindFirstTabStopCell(container)?.Focus();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Null when nothing is selected or when the selected row's container has not been
        /// generated.
        /// </summary>
        internal DataGridRow SelectedRow
        {
            get
            {
                try
                {
                    if (SelectedIndex >= 0)
                    {
                        return ItemContainerGenerator.ContainerFromIndex(SelectedIndex) as DataGridRow;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }

                return null;
            }
        }

        /// <summary>
        /// With no row argument, the selected row is used. Indices are tried from the left or from
        /// the right, and the first cell that is a tab stop wins. A null row or a row with no
        /// tab-stop cell gives null.
        /// </summary>
        internal DataGridCell FindFirstTabStopCell(DataGridRow row = null, bool leftToRight = true)
        {
            row = row ?? SelectedRow;

            return GlobalExtensions.Range(0, Columns.Count, leftToRight ? ListSortDirection.Ascending : ListSortDirection.Descending).Where(i => GetCell(row, i)?.IsTabStop == true).Select(i => GetCell(row, i)).FirstOrDefault();
        }

        /// <summary>
        /// column must be a valid index into Columns, since the scroll retry indexes that
        /// collection directly.
        /// </summary>
        internal DataGridCell GetCell(DataGridRow rowContainer, int column)
        {
            if (rowContainer != null)
            {
                var presenter = FindVisualChild<System.Windows.Controls.Primitives.DataGridCellsPresenter>(rowContainer);

                // A row whose template has not been applied has no presenter yet, so the template
                // is applied and the search repeated.
                if (presenter == null)
                {
                    rowContainer.ApplyTemplate();
                    presenter = FindVisualChild<System.Windows.Controls.Primitives.DataGridCellsPresenter>(rowContainer);
                }

                if (presenter != null)
                {
                    DataGridCell cell = presenter.ItemContainerGenerator.ContainerFromIndex(column) as DataGridCell;

                    // A cell that has not been generated is scrolled into view and looked up
                    // again. This scrolls the grid as a side effect and can still yield null.
                    if (cell == null)
                    {
                        ScrollIntoView(rowContainer, Columns[column]);

                        cell = presenter.ItemContainerGenerator.ContainerFromIndex(column) as DataGridCell;
                    }

                    return cell;
                }
            }

            return null;
        }

        /// <summary>
        /// Depth-first search that returns the first descendant of type T, checking each child
        /// before that child's own children.
        /// </summary>
        private static T FindVisualChild<T>(DependencyObject obj)
            where T : DependencyObject
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(obj); i++)
            {
                var child = VisualTreeHelper.GetChild(obj, i);
                if (child != null && child is T)
                    return (T)child;

                var childOfChild = FindVisualChild<T>(child);
                if (childOfChild != null)
                    return childOfChild;
            }
            return null;
        }

        /// <summary>
        /// Marks the double-click handled in the preview phase so it does not route on to later
        /// handlers.
        /// </summary>
        private void Thumb_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                e.Handled = true;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

        }
    }
}
