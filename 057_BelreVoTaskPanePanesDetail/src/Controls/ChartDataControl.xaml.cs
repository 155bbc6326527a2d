using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.Panes.Detail.ChartUtilities;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.TaskPane.Lib;
using Keyboard = System.Windows.Input.Keyboard;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for ChartDataControl.xaml
    /// </summary>
    public partial class ChartDataControl : UserControl
    {
        private ChartInfoViewModel vm;

        public ChartDataControl()
        {
            InitializeComponent();

            DataContextChanged += ChartDataControl_DataContextChanged;
        }

        private void ChartDataControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Handlers are attached to the new view model each time DataContext changes; the old
            // view model's handlers are never detached.
            vm = DataContext as ChartInfoViewModel;
            if (vm != null)
            {
                vm.ColumnChangeFinished += dgChartData.FocusCurrentCellOnEvent;
                vm.ColumnDeleteFinished += OnColumnDeleteFinished;
                vm.ColumnAddFinished += OnColumnAddFinished;
            }
        }

        private void OnColumnDeleteFinished(object sender, EventArgs e)
        {
            try
            {
                var columnToFocusIndex = vm.GetLastDeletedColumnIndex();

                // If a user is rapidly deleting multiple columns in a row (within a half second), there will already be multiple
                // queued up delete tasks before the user interaction is prevented from processing more clicks.  
                // After the delete dispatch is completed, we'll set the focus accordingly based on the last deleted column index at the time this method was called.
                // Unfortunately by design of this .NET component, we cannot check the focus while it is busy processing (dispatch) on the background thread.
                // We have to wait until one of the faster responding events to get control back on the background thread.
                // Thanks to the nature of queueing the events up, our coding focus changes will also be queued to the end.  
                // In that case our index would be incorrect.  
                // Also if you pressed delete key multiple times, similiar weirdness would be seen.
                // This is a trade off we made because the "focus next column if one exists" requirement is secondary to user editing performance.

                if( columnToFocusIndex == -1 || vm.GetColumnCount() == 0 )
                {
                    // With no column left to focus, the grid gets keyboard focus so the arrow keys
                    // still work.
                    dgChartData.Focus(); //give focus to datagrid so user can use up down left right
                    return;
                }

                // Focus moves one column to the left, so deleting column 3 focuses column 2;
                // deleting column 0 keeps 0.
                if( columnToFocusIndex > 0 )
                {
                    columnToFocusIndex--; //assumes delete left most column
                }
                
                dgChartData.SelectCell( 0, columnToFocusIndex ); //row needs to be lower
                dgChartData.FocusCurrentCell(); //we need to perform focus just after the delegate finishes recalculating the grid.
            }
            catch( Exception ex )
            {
                TPLogger.Error( ex );
            }
        }

        private void OnColumnAddFinished(object sender, EventArgs e)
        {
            try
            {
                // The newest column is last, so with 4 columns index 3 is focused; with zero
                // columns nothing happens.
                var columnToFocusIndex = vm.GetColumnCount() - 1;
                if( columnToFocusIndex < 0 )
                {
                    return;
                }

                dgChartData.SelectCell( 0, columnToFocusIndex ); //row needs to be lower.  not sure why
                dgChartData.FocusCurrentCell(); //we need to perform focus just after the delegate finishes recalculating the grid.
            }
            catch( Exception ex )
            {
                TPLogger.Error( ex );
            }
        }

        /// <summary>
        /// The columns are named by the chart's column ids, such as "CUSTOM Y(0)", which read as no
        /// binding path; each column reads its cell by its id instead.
        /// </summary>
        private void DataGrid_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
        {
            if (e.Column is DataGridBoundColumn column)
            {
                column.Binding = new System.Windows.Data.Binding("[" + e.PropertyName + "]");
            }
        }

        private void DataGrid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Without a view model or undo handler, all keys go through to the grid unchanged.
            if (vm == null || vm.UndoRedoHandler == null)
                return;

            var key = e.Key;
            switch (key)
            {
                case Key.Delete:
                    // Delete clears the cell contents the same way Backspace does and does not
                    // remove rows.
                    dgChartData.HandleBackspace();
                    e.Handled = true;
                    break;
                case Key.Z:
                    if ((Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
                    {
                        // Undoing a column delete first adds a blank column, so the restored cells
                        // have a column to go into.
                        if (vm.UndoRedoHandler.GetLastAction() == "columnDelete") //if last action was deleting a column, we actually add back a blank column.
                        {
                            vm.AddUserDefinedColumn( "", true );
                        }

                        var memento = vm.UndoRedoHandler.Undo();
                        if (memento != null)
                        {
                            dgChartData.ClearSelectedCells();
                            // Every cell changed by the undo is selected again, so the user can
                            // see what was restored.
                            foreach (var change in memento.State.Cells.SelectMany(cellList => cellList.Value))
                            {
                                dgChartData.SelectCell(change.RowIndex, change.ColumnIndex);
                            }

                            dgChartData.FocusCurrentCell();
                            // The key is marked handled only when there was something to undo, so
                            // otherwise the grid's default handling still runs.
                            e.Handled = true;
                        }
                    }
                    break;
                case Key.Y:
                    if ((Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
                    {
                        var memento = vm.UndoRedoHandler.Redo();
                        if (memento != null)
                        {
                            dgChartData.ClearSelectedCells();
                            // Redo selects the affected cells in the same way as undo.
                            foreach (var change in memento.State.Cells.SelectMany(cellList => cellList.Value))
                            {
                                dgChartData.SelectCell(change.RowIndex, change.ColumnIndex);
                            }
                            dgChartData.FocusCurrentCell();
                            e.Handled = true;
                        }
                    }
                    break;
            }
        }
    }
}
