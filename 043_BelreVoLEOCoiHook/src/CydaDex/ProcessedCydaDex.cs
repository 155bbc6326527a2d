/*
 * Turns a CydaDexFormula into the layout facts a table writer needs. These are the axis each input
 * runs along, the input values with blank entries removed and the gap positions, per-item
 * date/options settings, table-wide options, and the worksheet cells and block sizes for the body
 * and labels. All work runs in the constructor in a fixed order: input combination, axes, input
 * data and gaps, item options, table options, then, when the formula's own Type has outputs, body
 * placement followed by label placement. Each step reads state set by earlier ones; for example,
 * GetAxisInputs relies on the axes and GapInfo, and label placement relies on
 * TableBodyStartingCell and DataOutputInfo. OffSetCalculator is handed this instance to compute
 * block info.
 */
namespace BelreVo.LEO.CoiHook.CydaDex
{
    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Office.Excel;
    using Microsoft.Office.Interop.Excel;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using Point = System.Drawing.Point;

    /// <summary>
    /// Represents processed CydaDex inputs and options in a readily accessible state
    /// Includes methods for retrieving additional data relating to table output and position 
    /// </summary>
    public class ProcessedCydaDex : IProcessedTable
    {
        #region Nested Types

        /// <summary>
        /// Values are 1-based slice positions across an input range: slice 1 holds the input values
        /// themselves, Date is slice 2 and Options, by implicit increment, slice 3.
        /// </summary>
        private enum AxisOffset
        {
            Date = 2,
            Options,
        }

        public class TableGapInfo : IGapInfo
        {
            public int[] RowGaps { get; }

            public int[] ColGaps { get; }

            /// <summary>
            /// X-axis gaps are taken first and become column gaps; Y-axis gaps become row gaps.
            /// Both lists are copied into arrays.
            /// </summary>
            public TableGapInfo(List<int> xAxisGaps, List<int> yAxisGaps)
            {
                ColGaps = xAxisGaps.ToArray();
                RowGaps = yAxisGaps.ToArray();
            }
        }

        public enum InputsCombination
        {
            AllRanges,
            AllSets,
            IdentifierSetAndDataItemRange,
            IdentifierRangeAndDataItemSet,
        }

        /// <summary>
        /// Lists possible outputs for curr CydaDex
        /// </summary>
        public enum OutputArea
        {
            XAxisLabel,
            YAxisLabel,
            TableBody,
        }

        private enum TableInputType
        {
            DataItem,
            Identifiers,
        }
        #endregion
        /// <summary>
        /// Set once by DetermineInputCombination; axis and body placement both switch on it.
        /// </summary>
        private InputsCombination FormulaInputsCombination;

        #region Input Properties
        public string ScalingMessage => _scalingInfo.ScalingMessage;

        public void AddScalingFromFormat(DataItemFormat format)
        {
            _scalingInfo.AddScalingFromFormat(format);
        }

        /// <summary>
        /// Returns the formula type of this table, which is always CydaDex
        /// </summary>
        public TableFormulaType FormulaType => TableFormulaType.CydaDex;

        /// <summary>
        /// Returns the CydaDex to which this object pertains
        /// </summary>
        public CydaDexFormula Formula { get; private set; }

        /// <summary>
        /// Represents a range or non-range input for DataItems parameter
        /// </summary>
        private DynamicInput DataItems => Formula.DataItems;

        /// <summary>
        /// Represents a range or non-range input for Identifiers parameter
        /// </summary>
        private DynamicInput Identifiers => Formula.Identifiers;

        /// <summary>
        /// Indicates whether instance has a set input - allows external callers to identify a potentially unsupported condition
        /// </summary>
        public bool HasSet => (FormulaInputsCombination != InputsCombination.AllRanges);

        /// <summary>
        /// Indicates whether Identifiers input runs from left to right, up to down or is a set
        /// </summary>
        public TableAxis IdentifiersAxis { get; private set; }

        /// <summary>
        /// Returns just the user entered identifiers values for external processing
        /// </summary>
        public IEnumerable<Object> IdentifiersInputData { get; private set; }

        /// <summary>
        /// Indicates whether DataItems input runs from left to right, up to down or is a set
        /// </summary>
        public TableAxis DataItemsAxis { get; private set; }

        /// <summary>
        /// Returns just the user entered data items values for external processing
        /// </summary>
        public IEnumerable<Object> DataItemsInputData { get; private set; }

        /// <summary>
        /// Indicates whether the flow direction for DataItems is left to right.<c>False</c> if it's top to bottom.
        /// </summary>
        public Boolean DataItemsInRow => (DataItemsAxis == TableAxis.X);

        /// <summary>
        /// Indicates which axis the date and options parameter columns run in
        /// </summary>
        public TableAxis OptionsAxis { get; private set; }

        #endregion

        #region Output Properties

        /// <summary>
        /// Reads the formula's own Type rather than FormulaType, which always reports CydaDex, and
        /// gates body and label placement in the constructor.
        /// </summary>
        private bool _hasOutputs => Formula.Type == TableFormulaType.CydaDex || Formula.Type == TableFormulaType.AlvatecReport;

        /// <summary>
        /// Settings for current table
        /// </summary>
        public CydaDexOptions TableOptions { get; private set; }

        /// <summary>
        /// Cell the table body should be outputted to
        /// </summary>
        public Range TableBodyStartingCell { get; private set; }

        /// <summary>
        /// Cell header values should be outputted to
        /// </summary>
        public Range XAxisLabelStartingCell { get; private set; }

        /// <summary>
        /// Cell column values should be outputted to
        /// </summary>
        public Range YAxisLabelStartingCell { get; private set; }

        /// <summary>
        /// Positions of the gaps in the row and column inputs
        /// </summary>
        public IGapInfo GapInfo { get; private set; }

        /// <summary>
        /// Stores the height and width to  fill in value for both the header
        /// and the body
        /// </summary>
        public OutputInfo DataOutputInfo { get; private set; }

        public bool UseNamesAsLabelsIfDescriptionIsBlank => false;

        public DataItemFormat.NumberFormatType DefaultNumberFormat => DataItemFormat.NumberFormatType.NumericWithDecimals;

        readonly ScalingInfo _scalingInfo = new ScalingInfo();
        #endregion

        /// <summary>
        /// Keys are positions in the gap-stripped input list, not cell offsets, and only items with
        /// a date or an options value get an entry.
        /// </summary>
        public Dictionary<int, CydaDexOptions> InputOptions { get; } = new Dictionary<int, CydaDexOptions>();

        public ProcessedCydaDex(CydaDexFormula formula)
        {
            Formula = formula ?? throw new ArgumentNullException(nameof(formula));
            // The combination must be known before LoadInputDirections, which throws for every
            // combination except AllRanges and IdentifierSetAndDataItemRange, so construction
            // fails for the other two.
            DetermineInputCombination();
            LoadInputDirections();

            // Needs the axes to slice the ranges along, and sets GapInfo, which GetAxisInputs then
            // uses to strip the same gaps from date and options slices.
            LoadInputData();

            LoadDateAndOtherItemOptions();
            LoadTableOptions();

            if (_hasOutputs)
            {
                DetermineDataOutputInfo();
                DetermineLabelOutput();
            }
        }

        /// <summary>
        /// Both-ranges is tested first, so each later single-range test implies the other input is
        /// a set; e.g. identifiers as a set with data items as a range gives
        /// IdentifierSetAndDataItemRange.
        /// </summary>
        private void DetermineInputCombination()
        {
            if ((Identifiers.Type == DynamicInput.InputType.Range) && (DataItems.Type == DynamicInput.InputType.Range))
            {
                FormulaInputsCombination = InputsCombination.AllRanges;
                return;
            }

            if (DataItems.Type == DynamicInput.InputType.Range)
            {
                FormulaInputsCombination = InputsCombination.IdentifierSetAndDataItemRange;
                return;
            }

            if (Identifiers.Type == DynamicInput.InputType.Range)
            {
                FormulaInputsCombination = InputsCombination.IdentifierRangeAndDataItemSet;
                return;
            }

            FormulaInputsCombination = InputsCombination.AllSets;
        }
        private void LoadInputDirections()
        {
            switch (FormulaInputsCombination)
            {
                case InputsCombination.AllRanges:
                    int IdentifiersColumn = Identifiers.Range.Column;
                    int DataItemsColumn = DataItems.Range.Column;
                    // The input whose range starts in the left column runs along Y and the other
                    // along X; e.g. identifiers starting in column 2 and data items in column 4
                    // gives identifiers Y and data items X. Equal starting columns throw.
                    if (IdentifiersColumn < DataItemsColumn)
                    {
                        IdentifiersAxis = TableAxis.Y;
                        DataItemsAxis = TableAxis.X;
                        break;
                    }
                    else if (IdentifiersColumn > DataItemsColumn)
                    {
                        IdentifiersAxis = TableAxis.X;
                        DataItemsAxis = TableAxis.Y;
                        break;
                    }
                    else
                    {
                        throw new InvalidOperationException("Range inputs overlap each other");
                    }
                // With identifiers as a set, the axes are fixed: identifiers Y, data items X.
                case InputsCombination.IdentifierSetAndDataItemRange:
                    IdentifiersAxis = TableAxis.Y;
                    DataItemsAxis = TableAxis.X;
                    break;
                case InputsCombination.IdentifierRangeAndDataItemSet:
                // AllSets also falls into this default, so HasSet can only be true here for
                // IdentifierSetAndDataItemRange.
                default:
                    throw new NotSupportedException($"Cannot load input direction because input combination of {FormulaInputsCombination.ToString()} inputs is not supported");
            }
        }

        private void LoadTableOptions()
        {
            TableOptions = CydaDexOptions.CreateTableScopedOptions(Formula.KeyValueOptionsString);
        }

        private void LoadInputData()
        {
            // Gap lists start empty, so an input given as a set adds no gaps and its InputData
            // property stays null.
            List<int> identifiersGapIndices = new List<int>();
            if (Identifiers.Type == DynamicInput.InputType.Range)
            {
                // Slice 1 along the input's axis holds the values; blank entries are stripped in
                // place so IdentifiersInputData keeps only non-blank values.
                var dynamicInputs = new List<object>(Identifiers.Range.GetValueSlice(IdentifiersAxis, 1));
                identifiersGapIndices = IdentifyAndRemoveGapsFromInput(dynamicInputs);
                IdentifiersInputData = dynamicInputs;
            }

            List<int> dataItemGapIndices = new List<int>();
            if (DataItems.Type == DynamicInput.InputType.Range)
            {
                var dynamicInputs = new List<object>(DataItems.Range.GetValueSlice(DataItemsAxis, 1));
                dataItemGapIndices = IdentifyAndRemoveGapsFromInput(dynamicInputs);
                DataItemsInputData = dynamicInputs;
            }

            // Gaps of whichever input runs along X become column gaps, and the other input's gaps
            // become row gaps.
            var colGaps = IdentifiersAxis == TableAxis.X ? identifiersGapIndices : dataItemGapIndices;
            var rowGaps = IdentifiersAxis == TableAxis.Y ? identifiersGapIndices : dataItemGapIndices;
            GapInfo = new TableGapInfo(colGaps, rowGaps);
        }

        /// <summary>
        /// Walks backwards so RemoveAt never shifts an index not yet visited; returned indices are
        /// original positions in descending order. Example: [A, null, " ", B] returns [2, 1] and
        /// leaves [A, B].
        /// </summary>
        internal static List<int> IdentifyAndRemoveGapsFromInput(IList<Object> input)
        {
            List<int> gapIndices = new List<int>();
            for (int index = input.Count - 1; index >= 0; --index)
            {
                if (IsGap(input[index]))
                {
                    gapIndices.Add(index);
                    input.RemoveAt(index);
                }
            }
            return gapIndices;
        }

        /// <summary>
        /// Builds a fresh list from GapInfo's array, so callers get a copy of the indices rather
        /// than the array itself.
        /// </summary>
        private List<int> GapsForAxis(TableAxis axis)
        {
            return new List<int>(axis == TableAxis.X ? GapInfo.ColGaps : GapInfo.RowGaps);
        }

        /// <summary>
        /// Only null or an empty or whitespace-only string counts as a gap; any other value,
        /// including 0, is kept.
        /// </summary>
        private static bool IsGap(Object input) => input is null || (input is string str && string.IsNullOrWhiteSpace(str));

        private List<Object> GetAxisInputs(AxisOffset axisOffset)
        {
            bool alreadyPopulated = false;
            List<Object> axisContent = null;

            int offset = (int)axisOffset;
            // A range supplies this slice only if InputItemSize along its axis reaches the offset;
            // e.g. an identifiers range with InputItemSize 2 has a date slice but no options
            // slice.
            if ((Identifiers.Type == DynamicInput.InputType.Range) && Identifiers.Range.InputItemSize(IdentifiersAxis) >= offset)
            {
                alreadyPopulated = true;
                axisContent = new List<Object>(Identifiers.Range.GetValueSlice(IdentifiersAxis, offset));
                // Removing the same gap indices as were removed from slice 1 keeps each
                // date/options entry aligned with its stripped input value.
                axisContent.RemoveAllAtIndices(GapsForAxis(IdentifiersAxis));
                OptionsAxis = IdentifiersAxis;
            }

            // Only one input may carry date/options slices; if both qualify this throws, and if
            // neither does the method returns null and OptionsAxis is left unchanged.
            if ((DataItems.Type == DynamicInput.InputType.Range) && DataItems.Range.InputItemSize(DataItemsAxis) >= offset)
            {
                if (alreadyPopulated)
                {
                    throw new InvalidOperationException($"Input items can be for either identifiers or data items, but not both");
                }

                alreadyPopulated = true;
                axisContent = new List<Object>(DataItems.Range.GetValueSlice(DataItemsAxis, offset));
                axisContent.RemoveAllAtIndices(GapsForAxis(DataItemsAxis));
                OptionsAxis = DataItemsAxis;
            }

            return axisContent;
        }

        private void LoadDateAndOtherItemOptions()
        {
            var dateInputs = GetAxisInputs(AxisOffset.Date);

            // Null means neither input is wide enough for a date slice, so no item options are
            // loaded.
            if (dateInputs is null)
            {
                return;
            }

            // May be null when the input reaches the date slice but not the options slice;
            // optionsInput is then null for every item.
            var optionInputs = GetAxisInputs(AxisOffset.Options);

            for (int index = 0; index < dateInputs.Count; ++index)
            {
                string dateInput = dateInputs[index]?.ToString();
                // Both slices come from the same input, because any input wide enough for options
                // is also wide enough for dates and GetAxisInputs throws when both inputs qualify,
                // so after gap removal they have equal length.
                string optionsInput = optionInputs?[index]?.ToString();

                // An entry is added only when at least one of date or options is present.
                if (!(dateInput is null && optionsInput is null))
                {
                    InputOptions.Add(index, CydaDexOptions.CreateItemScopedOptions(dateInput, optionsInput));
                }
            }
        }

        private void DetermineDataOutputInfo()
        {
            switch (FormulaInputsCombination)
            {
                case InputsCombination.AllRanges:
                    // The body starts where the identifiers' first row or column meets the data
                    // items' first column or row. Example: identifiers down column B from row 5
                    // and data items across a row starting in column D meet at D5.
                    var adjacentStartingCell = Identifiers.Range.Application.Intersect(
                        IdentifiersAxis == TableAxis.Y ?
                            Identifiers.Range.Rows[1].EntireRow :
                            Identifiers.Range.Columns[1].EntireColumn,
                        DataItemsAxis == TableAxis.Y ?
                            DataItems.Range.Rows[1].EntireRow :
                            DataItems.Range.Columns[1].EntireColumn);
                    TableBodyStartingCell = adjacentStartingCell;
                    break;
                case InputsCombination.IdentifierSetAndDataItemRange:
                    // With identifiers as a set, the body starts four rows below the first data
                    // item cell, in the same column.
                    TableBodyStartingCell = DataItems.Range.GetFirstCell().Offset[4, 0];
                    break;
                case InputsCombination.IdentifierRangeAndDataItemSet:
                default:
                    throw new NotSupportedException($"Cannot determine data output info because input combination of {FormulaInputsCombination.ToString()} inputs is not supported");
            }

            // Created with only TableBody filled; DetermineLabelOutput adds the label parts later,
            // so it must run after this method.
            DataOutputInfo = new OutputInfo
            {
                TableBody = OffSetCalculator.GetOutputBlocksInfo(this, OutputArea.TableBody, GetInputsLength(OutputArea.TableBody))
            };
        }

        /// <summary>
        /// With no table options there are no labels; AllLabelsOn shows both axes; otherwise the
        /// labels option must be "dataitems" for the data items input or "companynames" for the
        /// identifiers input.
        /// </summary>
        private bool LabelsOptionSetToShowOnAxis(DynamicInput axisType)
        {
            if (TableOptions == null)
            {
                return false;
            }

            if (TableOptions.AllLabelsOn)
            {
                return true;
            }

            if (axisType == DataItems)
            {
                return (TableOptions.GetLabelsOption() == "dataitems");
            }

            if (axisType == Identifiers)
            {
                return (TableOptions.GetLabelsOption() == "companynames");
            }

            return false;
        }

        private void DetermineLabelOutput()
        {
            // If all labels are disabled, there are no labels to output
            if (TableOptions != null && !TableOptions.AnyLabelsOn)
            {
                return;
            }

            // The X side is whichever input runs across, i.e. data items when DataItemsInRow.
            var xSideInput = DataItemsInRow ? DataItems : Identifiers;
            Point xBlockOffset = OffSetCalculator.GetLabelOffsetFromData(xSideInput, TableBodyStartingCell, TableAxis.X);
            // The label is placed only if its row stays at 1 or above and labels are enabled for
            // that input; e.g. body row 1 with offset Y -1 gives row 0, so no X label.
            if ((TableBodyStartingCell.Row + xBlockOffset.Y) > 0 && LabelsOptionSetToShowOnAxis(xSideInput))
            {
                XAxisLabelStartingCell = TableBodyStartingCell.Offset[xBlockOffset.Y, xBlockOffset.X];
                // The X label block is one row high and as wide as the X-axis input.
                DataOutputInfo.XAxisLabel = OffSetCalculator.GetOutputBlocksInfo(this, OutputArea.XAxisLabel, GetInputsLength(OutputArea.XAxisLabel));
            }

            var ySideInput = DataItemsInRow ? Identifiers : DataItems;
            Point yBlockOffset = OffSetCalculator.GetLabelOffsetFromData(ySideInput, TableBodyStartingCell, TableAxis.Y);
            // The same check for columns: the Y label must land in column 1 or later.
            if ((TableBodyStartingCell.Column + yBlockOffset.X) > 0 && LabelsOptionSetToShowOnAxis(ySideInput))
            {
                YAxisLabelStartingCell = TableBodyStartingCell.Offset[yBlockOffset.Y, yBlockOffset.X];
                DataOutputInfo.YAxisLabel = OffSetCalculator.GetOutputBlocksInfo(this, OutputArea.YAxisLabel, GetInputsLength(OutputArea.YAxisLabel));
            }
        }

        /// <summary>
        /// Labels are a single row or column, while the body spans both axes. Example: 3 data items
        /// across and 5 identifiers down give a body of 3×5, an X label of 3×1 and a Y label of
        /// 1×5.
        /// </summary>
        private Size GetInputsLength(OutputArea targetedArea)
        {
            var blockWidth = targetedArea == OutputArea.YAxisLabel ? 1 : GetInputAxisLength(TableAxis.X);
            var blockHeight = targetedArea == OutputArea.XAxisLabel ? 1 : GetInputAxisLength(TableAxis.Y);
            return new Size(blockWidth, blockHeight);
        }

        private int GetInputAxisLength(TableAxis tableAxis)
        {
            // An axis matching DataItemsAxis reads the data items; any other axis reads the
            // identifiers.
            TableInputType inputType = tableAxis == DataItemsAxis ? TableInputType.DataItem : TableInputType.Identifiers;

            if (inputType == TableInputType.DataItem)
            {
                if (DataItems.Type != DynamicInput.InputType.Range)
                {
                    throw new NotSupportedException("Set input for Data Items is not yet supported");
                }

                return DataItemsInputData.Count();
            }

            if (inputType == TableInputType.Identifiers)
            {
                if (Identifiers.Type != DynamicInput.InputType.Range)
                {
                    // Identifiers given as a set have no item count, so the height comes from the
                    // sheet's used extent below the body start.
                    return GetOutputClearLength(TableBodyStartingCell);
                }
                else
                {
                    return IdentifiersInputData.Count();
                }
            }

            throw new NotSupportedException($"Failed to get the size for the input on {tableAxis.ToString()} axis: ({(inputType).ToString()}) is not supported as an input");
        }

        /// <summary>
        /// Counts rows from the start row through the last used cell's row inclusive; e.g. start
        /// row 6 and last used row 20 give 15. Returns 1 if the last used row is not below the
        /// start, and 0 after logging if the sheet lookup throws.
        /// </summary>
        private int GetOutputClearLength(Range startRange)
        {
            try
            {
                var worksheet = startRange.Parent;
                var height = worksheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Row;
                return (height > startRange.Row) ? height - startRange.Row + 1 : 1;
            }
            catch(Exception e)
            {
                Log.Error($"Cannot get height of worksheet for {startRange?.SafeGetAddress()}", e);
                return 0;
            }
        }
    }
}
