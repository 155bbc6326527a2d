/*
 * Shows the data placement prompt over Excel; the view model built in the constructor keeps the
 * target range, placement action and cell-selection tracking, and releasing it when the window
 * unloads ends that tracking. Both buttons only close the window.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.CellRefPicker;
using Microsoft.Office.Interop.Excel;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Data Placement Helper
    /// </summary>
    internal partial class DataPlacementHelperWindow : System.Windows.Window
    {
        internal DataPlacementHelperWindow(ExcelApplication excelRef, ICoiDirectorInternal director, OutputData outputData, Range targetRange, DataPlacementActions placementAction, bool useManualCalculation, UndoInfo undoInfo)
        {
            // Created before InitializeComponent so bindings find their source; its constructor
            // sets DataPlacementHelper.IsDataPlacementInProgress and starts listening for
            // selection changes.
            this.DataContext = new DataPlacementHelperViewModel(excelRef, director, outputData, targetRange, placementAction, useManualCalculation, undoInfo);

            InitializeComponent();
        }

        /// <summary>
        /// The null-conditional cast skips disposal if DataContext is not IDisposable; otherwise
        /// the view model's cleanup clears the in-progress flag and stops selection monitoring.
        /// </summary>
        private void DataPlacementHelperWindow_Unloaded(object sender, RoutedEventArgs e)
        {
            (this.DataContext as IDisposable)?.Dispose();
        }

        /// <summary>
        /// Closing here writes no data itself.
        /// </summary>
        private void OverwriteOrInsertDataButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
