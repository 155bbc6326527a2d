using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Hacks around some WPF / DataGrid issues, including:
    /// - Allows the cell to be edited with ctrl+v or type-to-edit. By default this only works in Display Index 0.
    /// - Allows custom handling of backspace, ctrl+z, and ctrl+y. Right now ctrl+z and ctrl+y are just removed.
    /// </summary>
    internal class LessBuggyDataGrid : DataGrid
    {
        /// <summary>
        /// One time method to set up binding between ApplicationCommands.Paste and OnExecutedPaste.
        /// </summary>
        static LessBuggyDataGrid()
        {
            // Currently just create a paste binding.
            CommandManager.RegisterClassCommandBinding(
                typeof(LessBuggyDataGrid),
                new CommandBinding(
                    ApplicationCommands.Paste,
                    OnExecutedPaste,
                    OnCanExecutePaste));
        }

        /// <summary>
        /// Class callback to handle CanExecutePaste. Delegates to the instance handler.
        /// </summary>
        /// <param name="target">The object triggering CanExecute (should be type LessBuggyDataGrid).</param>
        /// <param name="args">Event arguments.</param>
        private static void OnCanExecutePaste(object target, CanExecuteRoutedEventArgs args)
        {
            ((LessBuggyDataGrid)target).OnCanExecutePaste(args);
        }

        /// <summary>
        /// Can execute default implementation. Pasting is always allowed.
        /// </summary>
        /// <param name="args">CanExecute Event arguments.</param>
        protected virtual void OnCanExecutePaste(CanExecuteRoutedEventArgs args)
        {
            // For now, always allow pasting.
            args.CanExecute = true;

            // This is to prevent bubbling. Either we delegate a paste, or the default paste command occurs and will bubble.
            args.Handled = true;
        }

        /// <summary>
        /// Class callback to handle Paste. Delegates to the instance handler, which parses what the user copied and tries to fit it on the grid.
        /// </summary>
        /// <param name="target">The object (should be type LessBuggyDataGrid) to handle that paste command.</param>
        /// <param name="args">ExecutedRouteEventArgs.</param>
        private static void OnExecutedPaste(object target, ExecutedRoutedEventArgs args)
        {
            ((LessBuggyDataGrid)target).OnExecutedPaste(args);
        }

        /// <summary>
        /// Default paste handler. This parses the clipboard and fits the copied data onto the cell. Currently this does not grow the grid.
        /// </summary>
        /// <param name="args">Executed event args.</param>
        protected virtual void OnExecutedPaste(ExecutedRoutedEventArgs args)
        {
            // When parsing or trimming throws, the error is logged and the paste is dropped,
            // leaving the grid unchanged.
            List<string[]> rowData;
            try
            {
                rowData = ClipboardHelper.ParseClipboardData();

                // Hack to prevent an extraneous "" entry on all pastes.
                TrimQuotationMarks(rowData);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return;
            }

            // Hack to prevent an extraneous null character on some copy-pastes.
            RemoveNullCharacter(rowData);

            // Handle the special case where the user has ONLY selected a single cell.
            if (rowData.Count == 1 && rowData[0].Length == 1)
            {
                // A single clipboard value is written into every selected cell, the way a
                // spreadsheet fills a selection.
                foreach (DataGridCellInfo cell in this.SelectedCells)
                {
                    // The row comes from the cell, so each selected cell is written on its own row
                    // and column.
                    int rowIndex = this.Items.IndexOf(cell.Item);
                    if (rowIndex == -1)
                    {
                        // A cell whose item is not in Items has no row to paste into, so it is
                        // skipped.
                        continue;
                    }

                    int columnDisplayIndex = cell.Column.DisplayIndex;
                    DataGridColumn column = this.ColumnFromDisplayIndex(columnDisplayIndex);

                    // if this fails, the column can't handle the data and should throw an exception
                    column.OnPastingCellClipboardContent(this.Items[rowIndex], rowData[0][0]);
                }
            }
            else
            {
                // This is the default paste behavior, it just puts as much into the datagrid as will fit. This currently won't grow the grid, and it doesn't remove double quote escape characters automatically.
                int rowIndex = this.Items.IndexOf(this.CurrentItem);
                if (rowIndex == -1)
                {
                    return;
                }

                // this is where we will stop overwriting cells if there are more rows of data than there is space in the grid
                int finalRowIndexToCopyInto = this.Items.Count - 1;

                // the number of rows it would have to grow to in order to fit all the data
                int expectedRowCount = finalRowIndexToCopyInto - rowIndex + 1;
                // The pasted block can run past the last row; for example, 5 clipboard rows pasted
                // from row 8 of a 10-row grid leave room for only 3.
                if (expectedRowCount < rowData.Count)
                {
                    // if the dataGridFacts isn't large enough to hold the data, add another row to the datagrid so we have enough rows
                    string[] newRow = new string[] { string.Empty, string.Empty };
                    // The padding row has two empty strings, so it is written as empty text into
                    // the first two columns it reaches.
                    rowData.Add(newRow);
                    // This raises the upper bound, but the loop below also stops at the last item
                    // in Items, which this method never grows.
                    finalRowIndexToCopyInto += rowData.Count - expectedRowCount;
                }

                // With whole-row selection there is no current column, so the paste starts at the
                // first column.
                int currentCellColumnDisplayIndex = this.SelectionUnit != DataGridSelectionUnit.FullRow ? this.CurrentColumn.DisplayIndex : 0;

                // this is the display index of the last column, which, when combined with the current cell's display index, indicates where we will stop overwriting cells on the datagrid
                // important for data where the row doesn't actually have the data for all the columns
                int finalColumnIndexToCopyInto = this.Columns.Count - 1;

                // the checks of columns and rows being less than the clipboard data are both necessary for the edge cases where its just too big to store in the datagrid and must stop. This can only happen in a one or 2d edge scenario
                for (int j = 0, rowPos = rowIndex; rowPos <= finalRowIndexToCopyInto && rowPos < this.Items.Count && j < rowData.Count; rowPos++, j++)
                {
                    // Columns past the last one are cut off; rows shorter than the block fill only
                    // their own width.
                    for (int i = 0, columnPos = currentCellColumnDisplayIndex; columnPos <= finalColumnIndexToCopyInto && i < rowData[j].Length; columnPos++, i++)
                    {
                        // Walking by display index keeps the paste in on-screen order even after
                        // the user reorders columns.
                        DataGridColumn column = this.ColumnFromDisplayIndex(columnPos);

                        // if there's nothing to paste in this cell, ignore it
                        if (rowData[j][i] != "\0")
                        {

                            // if this fails, the column can't handle the data and should throw an exception
                            column.OnPastingCellClipboardContent(this.Items[rowPos], rowData[j][i]);
                        }
                    }
                }
            }

            // Focus is put back on the current cell so keyboard editing carries on after the
            // paste.
            this.FocusCurrentCell();
        }

        /// <summary>
        /// Copy down from the first cell of each selected contiguous group of cells.
        /// </summary>
        private void CopyDown()
        {
            // Relies on SelectedCells being ordered so the source cell comes first; the values
            // come from the first selected item.
            IList<DataGridCellInfo> selectedCellList = this.SelectedCells;
            DataRowView copyFromRow = null;
            // Only rows that are DataRowView, other than the source row, are written; the source
            // row's own cells are skipped.
            for (int i = 0; i < selectedCellList.Count; i++)
            {
                DataGridCellInfo cell = selectedCellList[i];

                // Ignore NewDataPlaceholder rows, which don't have data views for the cell content parsing.
                if (!(cell.Item is DataRowView cellContent) || cellContent == copyFromRow)
                {
                    continue;
                }

                // If the first selected cell is not a DataRowView, copyFromRow stays null and no
                // cell is copied to.
                if (i == 0)
                {
                    // First row, remember for the rest of the rows
                    copyFromRow = cellContent;
                }
                else if (copyFromRow != null)
                {
                    int rowIndex = this.Items.IndexOf(cellContent);
                    int columnIndex = cell.Column.DisplayIndex;
                    DataGridColumn column = this.ColumnFromDisplayIndex(columnIndex);
                    // The source value is read by display index, so this assumes display order
                    // matches the DataRowView column order.
                    column.OnPastingCellClipboardContent(this.Items[rowIndex], copyFromRow[columnIndex]);
                }
            }

            this.FocusCurrentCell();
        }

        /// <summary>
        /// Copy right from the first cell of each selected contiguous group of cells.
        /// </summary>
        private void CopyRight()
        {
            // The first selected cell fixes the source column; other cells in that same column are
            // left alone.
            IList<DataGridCellInfo> selectedCellList = this.SelectedCells;
            int copyFromColumn = -1;
            for (int i = 0; i < selectedCellList.Count; i++)
            {
                DataGridCellInfo cell = selectedCellList[i];

                // Need to remember the first column index
                if (i == 0)
                {
                    copyFromColumn = cell.Column.DisplayIndex;
                    continue;
                }

                int columnIndex = cell.Column.DisplayIndex;
                if (columnIndex == copyFromColumn)
                {
                    continue;
                }

                if (!(cell.Item is DataRowView cellContent))
                {
                    continue;
                }

                int rowIndex = this.Items.IndexOf(cellContent);
                DataGridColumn column = this.ColumnFromDisplayIndex(columnIndex);
                // Each target takes the value from its own row, so every row is filled right from
                // its own source column.
                column.OnPastingCellClipboardContent(this.Items[rowIndex], cellContent[copyFromColumn]);
            }

            this.FocusCurrentCell();
        }

        /// <summary>
        /// Handles the case when the user hits backspace. This removes the values of all selected cells.
        /// </summary>
        public void HandleBackspace()
        {
            // Each selected data cell is cleared through the column's paste path, so the usual
            // conversion and validation apply.
            foreach (DataGridCellInfo cell in this.SelectedCells)
            {
                int columnIndex = cell.Column.DisplayIndex;
                if (!(cell.Item is DataRowView cellContent))
                {
                    continue;
                }

                int rowIndex = this.Items.IndexOf(cellContent);
                DataGridColumn column = this.ColumnFromDisplayIndex(columnIndex);
                column.OnPastingCellClipboardContent(this.Items[rowIndex], string.Empty);
            }

            // The current cell is saved before the selection is reset; both stay at 0 when there
            // is no current data row.
            int currentRow = 0;
            int currentColumn = 0;
            this.GetCurrentCellIndices(ref currentRow, ref currentColumn);

            // slighty hacky, this cell selection prevents issues where the grid thought the current cell being edited was the one in the second cell instead
            this.SelectCell(0, 0);

            // After the reset only the saved cell is selected and current, so repeated backspaces
            // act on one cell.
            this.ClearSelectedCells();
            this.SelectCell(currentRow, currentColumn);
            this.FocusCurrentCell();
        }

        /// <summary>
        /// Intercepts key down events. This allows us to handle some keys, including:
        /// - Backspace
        /// - Undo: Ctrl+Z
        /// - Redo: Ctrl+Y
        /// - All other input should function as normal (all other events are just passed up to the base keydown)
        /// </summary>
        /// <param name="e">Key event args.</param>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            // With no Items there is nothing to act on, so the base class handles the key as
            // usual.
            if (this.Items == null)
            {
                base.OnKeyDown(e);
                return;
            }

            switch (e.Key)
            {
                case Key.Escape:
                    // Escape is swallowed only with no modifier and outside an edit, so it cannot
                    // cancel anything and cannot bubble up to the host.
                    if (IsModifierKeyPressed(ModifierKeys.None) && IsCurrentCellNotBeingEdited())
                    {
                        e.Handled = true;
                    }

                    break;
                case Key.Back:
                    // Backspace inside an edited cell still deletes text; outside an edit it
                    // clears the selected cells.
                    if (IsCurrentCellNotBeingEdited())
                    {
                        this.HandleBackspace();
                        e.Handled = true;
                    }

                    break;
                case Key.Z:
                    // Ctrl+Z and Ctrl+Y are swallowed outside an edit so the grid's own undo and
                    // redo never run; inside an edit the text box keeps them.
                    if (IsModifierKeyPressed(ModifierKeys.Control) && IsCurrentCellNotBeingEdited())
                    {
                        e.Handled = true;
                    }

                    break;
                case Key.Y:
                    if (IsModifierKeyPressed(ModifierKeys.Control) && IsCurrentCellNotBeingEdited())
                    {
                        e.Handled = true;
                    }

                    break;
                case Key.D:
                    // Ctrl+D and Ctrl+R fill even while a cell is being edited, since no edit
                    // check is made here.
                    if (IsModifierKeyPressed(ModifierKeys.Control) && this.Items != null)
                    {
                        this.CopyDown();
                        e.Handled = true;
                    }

                    break;
                case Key.R:
                    if (IsModifierKeyPressed(ModifierKeys.Control))
                    {
                        this.CopyRight();
                        e.Handled = true;
                    }

                    break;
            }

            // Keys not handled here go on to DataGrid's normal handling.
            if (!e.Handled)
            {
                base.OnKeyDown(e);
            }
        }

        /// <summary>
        /// Check if the specified key is down currently.
        /// </summary>
        /// <param name="key">The key code.</param>
        /// <returns>True if the key is held down.</returns>
        private static bool IsModifierKeyPressed(ModifierKeys key)
        {
            // The check is inclusive: with Control and Shift both held, a check for Control alone
            // is still true.
            return (Keyboard.Modifiers & key) == key;
        }

        /// <summary>
        /// Common check used by several mitigation attempts for the datagrid. Determines whether the current cell is currently being edited or not.
        /// </summary>
        /// <returns>True if the cell is not being edited.</returns>
        private bool IsCurrentCellNotBeingEdited()
        {
            // Counted as being edited when there are no items, which keeps every key on its normal
            // path.
            if (this.Items == null)
            {
                return false;
            }

            // ItemCollection implements IEditableCollectionView, so this cast is implicit.
            IEditableCollectionView itemsEditableCollectionView = this.Items;
            if (itemsEditableCollectionView == null)
            {
                return false;
            }

            if (itemsEditableCollectionView.IsEditingItem)
            {
                // Another row is in edit, not the current one, so the current cell counts as not
                // being edited.
                if (itemsEditableCollectionView.CurrentEditItem != this.CurrentCell.Item)
                {
                    return true;
                }

                return false;
            }
         
            return true;
        }

        /// <summary>
        /// Remove string "\0" entries. This can happen right now on single cell copy, not sure why this happens.
        /// </summary>
        /// <param name="rowData">Array of strings to remove the entries from (by reference).</param>
        private static void RemoveNullCharacter(List<string[]> rowData)
        {
            // Only rows made of a single "\0" entry are removed; a "\0" inside a wider row stays
            // and is skipped when pasting.
            for (int i = 0; i < rowData.Count; i++)
            {
                string[] row = rowData[i];
                if (row.Length == 1 && row[0] == "\0")
                {
                    // The index is stepped back after the removal so the row that shifts into this
                    // slot is still checked.
                    rowData.RemoveAt(i--);
                }
            }
        }

        /// <summary>
        /// Remove extraneous characters in copy/paste. These are pasted from the excel doc.
        /// </summary>
        /// <param name="rowData">Array of strings to remove the entries from (by reference).</param>
        private static void TrimQuotationMarks(List<string[]> rowData)
        {
            // Strips one pair of surrounding quotes and unescapes doubled quotes, CSV style; for
            // example "a""b" becomes a"b.
            for (int i = 0; i < rowData.Count; i++)
            {
                for (int j = 0; j < rowData[i].Length; j++)
                {
                    // Look for the special characters as they only show up on multi-cell copies.
                    if (rowData[i][j].Length >= 2 && rowData[i][j].StartsWith("\"") && rowData[i][j].EndsWith("\""))
                    {
                        // The length of at least 2 guards the Substring, so a lone " is left as it
                        // is.
                        rowData[i][j] = rowData[i][j].Substring(1, rowData[i][j].Length - 2);
                        rowData[i][j] = rowData[i][j].Replace("\"\"", "\"");
                    }
                }
            }
        }

        /// <summary>
        /// Method used to perform focusing on the cell, requires an event handler signature so that it can be subscribed to events directly
        /// </summary>
        /// <param name="sender">The source</param>
        /// <param name="e">Event args</param>
        public void FocusCurrentCellOnEvent(object sender, EventArgs e)
        {
            // The event signature lets this be subscribed to events directly.
            this.FocusCurrentCell();
        }

        /// <summary>
        /// Take the current datagrid cell and attempt to bring it to the active keyboard UI focus.
        /// </summary>
        public void FocusCurrentCell()
        {
            // Both stay -1 when there is no current data row, and FocusCell then does nothing.
            int rowIndex = -1;
            int columnIndex = -1;
            this.GetCurrentCellIndices(ref rowIndex, ref columnIndex);
            
            // Focus on the cell element is needed because setting CurrentCell alone does not move
            // keyboard focus.
            this.FocusCell(rowIndex, columnIndex);
        }

        /// <summary>
        /// Take the specified cell and attempt to bring it to the active keyboard UI focus.
        /// </summary>
        public void FocusCell(int rowIndex, int columnIndex)
        {
            // Negative indexes mean there is no current cell, so nothing is focused.
            if (rowIndex >= 0 && columnIndex >= 0)
            {
                DataGridCell theCell = this.GetCell(rowIndex, columnIndex);
                if (theCell != null)
                {
                    theCell.Focus();
                }
            }
        }

        /// <summary>
        /// Function to select the cell at the supplied row and column, as well as set it as the current cell.
        /// </summary>
        /// <param name="rowIndex">Index of the row the cell is in.</param>
        /// <param name="columnIndex">Index of the column the cell is in.</param>
        public void SelectCell(int rowIndex, int columnIndex)
        {
            // The cell may have no visual yet; the call then just returns and leaves the selection
            // unchanged.
            DataGridCell theCell = this.GetCell(rowIndex, columnIndex);
            if (theCell == null)
            {
                return;
            }
            
            var cellInfo = new DataGridCellInfo(theCell);
            // The cell is added to the selection, not swapped in, so callers must clear first to
            // get a single selection.
            this.SelectedCells.Add(cellInfo);
            this.CurrentCell = cellInfo;
        }

        /// <summary>
        /// Function to clear all selected cells
        /// </summary>
        public void ClearSelectedCells()
        {
            this.SelectedCells.Clear();
        }

        /// <summary>
        /// Function that, unlike CurrentCell, which always has to be an entire cell, will get the row and column index
        /// for either a cell, or a row if entire row selection is on.
        /// </summary>
        /// <param name="rowIndex">Reference for row index</param>
        /// <param name="columnIndex">Reference for column index</param>
        public void GetCurrentCellIndices(ref int rowIndex, ref int columnIndex)
        {
            // For a placeholder or empty current cell the ref arguments are left as passed, so
            // callers choose the default.
            DataGridCellInfo currentCell = this.CurrentCell;
            if (!(currentCell.Item is DataRowView cell))
            {
                return;
            }

            // The row is an index into Items and the column a display index, matching what GetCell
            // and ColumnFromDisplayIndex expect.
            rowIndex = this.Items.IndexOf(cell);
            columnIndex = currentCell.Column.DisplayIndex;
        }

        /// <summary>
        /// Function that is meant to be used to selected and access the contents of a cell.
        /// This is required because when new rows are added to the datagrid, there's no way to refresh the grid (or bind to created visual elements) if we want
        /// to focus on the new cell in the datagrid, so we can use this to help get to the visual/grid cell element.
        /// This function can only be called after a new cell has been added from the server (once there's a row for a cell) else it will error.
        /// </summary>
        /// <param name="rowIndex">The index of the row on the datagrid that we'll be looking at</param>
        /// <param name="columnIndex">The index of the column on the datagrid that we'll be looking at</param>
        /// <returns>The cell for the specifed row and column index in the datagrid</returns>
        public DataGridCell GetCell(int rowIndex, int columnIndex)
        {
            // GetRow may scroll the grid to build a virtualized row, so calling this can move the
            // view.
            DataGridRow rowContainer = this.GetRow(rowIndex);

            if (rowContainer != null)
            {
                // Before the row is laid out its presenter may not exist yet, so the cell is
                // scrolled into view and the lookup tried again.
                DataGridCellsPresenter presenter = GetVisualChild<DataGridCellsPresenter>(rowContainer);
                if (presenter == null)
                {
                    this.ScrollIntoView(rowContainer, this.Columns[columnIndex]);
                    presenter = GetVisualChild<DataGridCellsPresenter>(rowContainer);
                }

                // try to get the cell but it may possibly be virtualized
                return (DataGridCell)presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex);
            }

            return null;
        }

        /// <summary>
        /// Using a visual parameter, attempt to get a child of a certain type. Typically used to find 
        /// specific controls inside of another control. The function is used to replace half-baked usages 
        /// of "VisualTreeHelper.GetChild", and searches the full tree
        /// </summary>
        /// <typeparam name="T">The type of parameter we're looking for a child of.</typeparam>
        /// <param name="parent">The visual we're trying to find the child of.</param>
        /// <returns>A child node of the visual.</returns>
        public static T GetVisualChild<T>(Visual parent) where T : Visual
        {
            // Depth-first search that returns the first match in child order, searching each
            // branch fully before its next sibling.
            T returnElement = null;
            int childrenCount = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < childrenCount; i++)
            {
                Visual currentChild = (Visual)VisualTreeHelper.GetChild(parent, i);
                // Only branches that are not already of type T are searched deeper.
                if (!(currentChild is T child))
                {
                    child = LessBuggyDataGrid.GetVisualChild<T>(currentChild);
                }

                returnElement = child;
                if (returnElement != null)
                {
                    break;
                }
            }

            return returnElement;
        }

        /// <summary>
        /// Attempts to get a row out of the control at a specified index. We also try to scroll to and set the row to visible to make it retrievable
        /// </summary>
        /// <param name="index">The index that we're finding the row for.</param>
        /// <returns>The row at the specified index</returns>
        public DataGridRow GetRow(int index)
        {
            // Under virtualization, rows off screen have no container, so a null here is expected.
            DataGridRow row = (DataGridRow)this.ItemContainerGenerator.ContainerFromIndex(index);
            if (row == null)
            {
                // The layout is updated and the row scrolled into view so a container is made;
                // Items[index] throws when index is out of range.
                this.UpdateLayout();
                this.ScrollIntoView(this.Items[index]);
                row = (DataGridRow)this.ItemContainerGenerator.ContainerFromIndex(index);
            }

            return row;
        }
    }
}
