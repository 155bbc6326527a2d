/*
 * Describes a report-type table whose body starts at the formula's data-items range and whose
 * output reaches to the worksheet's last used cell. The constructor measures that area and asks
 * OffSetCalculator for the table-body output blocks. AddRowsForColumnLabels is called later: it
 * puts the column labels at the old body start and moves the body start down by the given number
 * of rows. Apart from those, the axes, options, label rules and number format are fixed values.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class ProcessedRefreshableReport : IProcessedTable
    {
        public TableFormulaType FormulaType => TableFormulaType.AlvatecReport;

        public CydaDexFormula Formula { get; }

        public TableAxis DataItemsAxis => TableAxis.X;
        public TableAxis IdentifiersAxis => TableAxis.Y;

        public bool DataItemsInRow
        {
            get
            {
                return true;
            }
        }

        public IEnumerable<object> IdentifiersInputData
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// A single placeholder element, so any code that counts data items sees exactly one.
        /// </summary>
        public IEnumerable<object> DataItemsInputData { get; } = new[] { "dummy input for FDSREPORT" };

        public OutputInfo DataOutputInfo { get; private set; }

        /// <summary>
        /// Gap info with empty lists for both axes.
        /// </summary>
        public IGapInfo GapInfo { get; } = new ProcessedCydaDex.TableGapInfo(new List<int>(), new List<int>());

        public bool HasSet => true;

        public Dictionary<int, CydaDexOptions> InputOptions { get; } = new Dictionary<int, CydaDexOptions>();

        public TableAxis OptionsAxis => TableAxis.X;

        public Range TableBodyStartingCell { get; private set; }

        public CydaDexOptions TableOptions { get; } = CydaDexOptions.CreateTableScopedOptions(null);

        public Range XAxisLabelStartingCell { get; private set; }

        public Range YAxisLabelStartingCell => null;

        public bool UseNamesAsLabelsIfDescriptionIsBlank => true;

        public DataItemFormat.NumberFormatType DefaultNumberFormat => DataItemFormat.NumberFormatType.General;

        public ProcessedRefreshableReport(CydaDexFormula formula)
        {
            Formula = formula ?? throw new ArgumentNullException(nameof(formula));
            // The body starts at the formula's data-items range, and this value must be set before
            // SizeFromOutputToEndOfSheet reads it.
            TableBodyStartingCell = Formula.DataItems.Range;
            var outputSize = SizeFromOutputToEndOfSheet();
            DataOutputInfo = new OutputInfo
            {
                TableBody = OffSetCalculator.GetOutputBlocksInfo(this, ProcessedCydaDex.OutputArea.TableBody, outputSize),
            };
        }

        private Size SizeFromOutputToEndOfSheet()
        {
            try
            {
                var worksheet = TableBodyStartingCell.Parent;
                Range lastUsedRange = worksheet.UsedRange.SpecialCells(XlCellType.xlCellTypeLastCell);
                // Example: body at row 5, column 3 and the last used cell at row 20, column 10
                // give a height of 16 and a width of 8. If the last cell lies above or left of the
                // start, Max clamps that side to 1.
                int height = Math.Max(lastUsedRange.Row - TableBodyStartingCell.Row + 1, 1);
                int width = Math.Max(lastUsedRange.Column - TableBodyStartingCell.Column + 1, 1);
                return new Size(width, height);
            }
            catch (Exception ex)
            {
                // Any Excel interop failure is logged with the formula cell's address, and the
                // output falls back to a single 1x1 cell.
                Log.Error($"Error computing FDSREPORT output range for formula in {Formula?.FormulaCell?.SafeGetAddress()}", ex);
                return new Size(1, 1);
            }
        }

        public void AddRowsForColumnLabels(int numberOfColumns, int numberOfRows)
        {
            var labelSize = new Size(numberOfColumns, numberOfRows);

            // The labels take over the body's old start cell; the order matters, because the body
            // start is shifted only after the label blocks have been computed.
            XAxisLabelStartingCell = TableBodyStartingCell;
            DataOutputInfo.XAxisLabel = OffSetCalculator.GetOutputBlocksInfo(this, ProcessedCydaDex.OutputArea.XAxisLabel, labelSize);

            // Offset with only a row argument moves the body start down numberOfRows rows in the
            // same column.
            TableBodyStartingCell = TableBodyStartingCell.Offset[numberOfRows];
        }
    }
}
