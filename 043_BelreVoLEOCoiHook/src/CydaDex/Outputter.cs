/*
 * Writes one chunk of table data into Excel. WriteOutChunk takes the chunk's value grid and, when
 * a rowLabels column exists, keeps only the columns after it. It converts NA values,
 * quote-prefixes report strings, picks a number formatter, resolves the target blocks, writes each
 * block's slice with its formats, then writes the axis labels. Blocks come fresh from
 * OffSetCalculator when the table HasSet, otherwise from the table's stored DataOutputInfo, which
 * ClearOutputAndLabelRanges later clears. Cancellation is checked before each body block and once
 * after the body, so a cancelled chunk writes no labels.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Threading;
using BelreVo.LEO.CoiHook.Stach;
using BelreVo.Utilities.Atlas;
using ExcelRange = Microsoft.Office.Interop.Excel.Range;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public static class Outputter
    {
        private static ThreadLogger ThreadLogger = new ThreadLogger("Outputter");

        /// <summary>
        /// A fixed US culture makes the numeric test in TransformAlvatecReportStrings read '.' as
        /// the decimal point and ',' as the thousands separator, whatever the user's locale.
        /// </summary>
        private static CultureInfo UsCulture = CultureInfo.CreateSpecificCulture("en-US");

        /// <summary>
        /// Number styles to look for that will be forced to strings in Excel by prefixing them with a single quote
        /// </summary>
        private const NumberStyles NumberFormatsToPrefixWithQuote = NumberStyles.AllowLeadingWhite
                                                                    | NumberStyles.AllowTrailingWhite
                                                                    | NumberStyles.AllowLeadingSign
                                                                    | NumberStyles.AllowTrailingSign
                                                                    | NumberStyles.AllowParentheses
                                                                    | NumberStyles.AllowDecimalPoint
                                                                    | NumberStyles.AllowThousands;

        /// <summary>
        /// CydaDex formulas and row-based data get per-item formats built from metadata. Anything
        /// else is cast to StachData, so it must be one, and is formatted through StachFormatInfo.
        /// </summary>
        private static OutputRangeFormat GetOutputFormat(IProcessedTable processedTable, IStachData table)
        {
            var numberFormatter = processedTable.Formula.Type == TableFormulaType.CydaDex || table is RowBasedStachData
                ? GetCydaDexFormatter(processedTable, table)
                : GetStachFormatter((StachData)table);

            return new OutputRangeFormat(true, numberFormatter);
        }

        private static IExcelNumberFormatter GetCydaDexFormatter(IProcessedTable processedTable, IStachData table)
        {
            // When data items run along a row, each column holds one item, so formats are read
            // from column metadata and applied by column; otherwise they are read and applied by
            // row.
            var tfr = processedTable.DataItemsInRow ? FormatInfo.ApplyDirection.Columns : FormatInfo.ApplyDirection.Rows;
            DataItemFormat[] metadata = StachParser.GetFormatMetadata(table, tfr);
            var dataStrings = metadata.Select(f => f.GetExcelNumberFormat(processedTable.DefaultNumberFormat)).ToArray();
            // only for CydaDexs, because ALVATEC reports don't have scaling groups to scale
            if (processedTable is ProcessedCydaDex)
            {
                // For a ProcessedCydaDex, every item's format also registers its scaling with the
                // table, so building the formatter changes the table before the body is written.
                foreach (var formatData in metadata)
                {
                    ((ProcessedCydaDex) processedTable).AddScalingFromFormat(formatData);
                }
            }

            return new FormatInfo(dataStrings, tfr);
        }

        private static IExcelNumberFormatter GetStachFormatter(StachData table)
        {
            return new StachFormatInfo(table);
        }

        private static OutputRangeFormat GetHeaderFormat(IProcessedTable processedTable, IStachData table)
        {
            // Returns null for CydaDex or row-based data, which WriteDataAndApplyFormatsToRange
            // takes as "apply no formats".
            if (processedTable.Formula.Type == TableFormulaType.CydaDex || table is RowBasedStachData)
            {
                return null;
            }

            var numberFormatter = new StachHeaderFormatInfo((StachData)table);

            return new OutputRangeFormat(false, numberFormatter);
        }

        private static void WriteDataAndApplyFormatsToRange(object[,] data, List<OutputBlockAndOffsets> blocksAndOffsets, OutputRangeFormat outputFormat = null, CancellationToken? token = null)
        {
            // A null or empty block list writes nothing, and a null token skips the cancellation
            // checks.
            if (blocksAndOffsets == null || blocksAndOffsets.Count == 0)
            {
                return;
            }

            foreach (var outputBlockAndOffsets in blocksAndOffsets)
            {
                token?.ThrowIfCancellationRequested();

                var offsets = outputBlockAndOffsets.Offsets;
                var dataStartOffset = offsets.DataStartOffset;
                var dataEndOffset = offsets.DataEndOffset;

                // Offsets use X for column and Y for row, so the slice takes rows Y start to Y end
                // and columns X start to X end. Number formats go on before the values are
                // assigned, and text wrapping after.
                outputFormat?.ApplyFormatsToRange(outputBlockAndOffsets.OutputRange, dataStartOffset);

                var dataToOutput = data.Slice(dataStartOffset.Y, dataEndOffset.Y, dataStartOffset.X, dataEndOffset.X);

                outputBlockAndOffsets.OutputRange.Value = dataToOutput;

                outputFormat?.ApplyWrapTextFormat(outputBlockAndOffsets.OutputRange);
            }
        }

        /// <summary>
        /// Shapes labels for Excel: axis X gives one row of n cells and Y one column of n cells.
        /// For example, [a,b,c] on X becomes a 1×3 array and on Y a 3×1 array.
        /// </summary>
        private static object[,] Get2dOutputDataForLabels(TableAxis axis, string[] labels)
        {
            object[,] outputData;

            if (axis == TableAxis.X)
            {
                outputData = new object[1, labels.Length];
                for (int index = 0; index < labels.Length; index++)
                {
                    outputData[0, index] = labels[index];
                }
            }
            else
            {
                outputData = new object[labels.Length, 1];
                for (int index = 0; index < labels.Length; index++)
                {
                    outputData[index, 0] = labels[index];
                }
            }

            return outputData;
        }

        public static void WriteOutChunk(IProcessedTable table, StachPackage chunk, CancellationToken token)
        {
            ThreadLogger.Log($"Writing chunk for {table} on thread {Thread.CurrentThread.ManagedThreadId}");

            var stach = chunk.StachData;

            var outputData = GetCydaDexData(stach);
            // NA conversion runs before quote prefixing, and the prefix step exempts the literal
            // "#N/A" from its non-numeric rule.
            CydaDexUtilities.TransformDataHubNaToExcelNa(outputData, CydaDexUtilities.GetCydaDexNaForExcel(), table);

            TransformAlvatecReportStrings(table, outputData);
            // The formatter is built before AdjustAlvatecReportForHeaders runs, and that
            // adjustment runs before the body blocks are computed or read from DataOutputInfo.
            var outputFormat = GetOutputFormat(table, stach);

            AdjustAlvatecReportForHeaders(table, stach);
            // Size takes width then height, so the column count (dimension 1) comes first and the
            // row count (dimension 0) second.
            var outputBlocksAndOffsets = table.HasSet
                ? OffSetCalculator.GetOutputBlocksInfo(table, ProcessedCydaDex.OutputArea.TableBody, new Size(outputData.GetLength(1), outputData.GetLength(0)))
                : table.DataOutputInfo.TableBody;

            // Only ProcessedCydaDex stores the recomputed blocks, so a later clear uses the
            // same ranges.
            if (table is ProcessedCydaDex && table.HasSet)
            {
                table.DataOutputInfo.TableBody = outputBlocksAndOffsets;
            }

            WriteDataAndApplyFormatsToRange(outputData, outputBlocksAndOffsets, outputFormat, token);
            // Checked once more after the last body block, so a cancelled chunk stops before the
            // labels, whose writes take no token.
            token.ThrowIfCancellationRequested();

            OutputLabels(table, stach);

            ThreadLogger.Log($"WriteOutChunk complete for {table}");
        }

        /// <summary>
        /// Only refreshable reports with column-organized data are adjusted; a header grid that is
        /// empty in either dimension leaves the table unchanged. AddRowsForColumnLabels is called
        /// with the header column count first, then the row count.
        /// </summary>
        private static void AdjustAlvatecReportForHeaders(IProcessedTable processedTable, IStachData stach)
        {
            //for ALVATEC reports that have header rows, we need to adjust the body output
            if (processedTable is ProcessedRefreshableReport && stach.TableType == StachType.ColumnOrganized)
            {
                int numHeaderRows = stach.Headers.GetLength(0);
                int numHeaderColumns = stach.Headers.GetLength(1);

                if (numHeaderRows < 1 || numHeaderColumns < 1)
                {
                    return;
                }

                ((ProcessedRefreshableReport) processedTable).AddRowsForColumnLabels(numHeaderColumns, numHeaderRows);
            }
        }

        private static void TransformAlvatecReportStrings(IProcessedTable processedTable, object[,] outputData)
        {
            // Reads the two prefix switches from Settings; the internal overload takes them as
            // arguments instead.
            TransformAlvatecReportStrings(processedTable, outputData, Settings.DisableFdsReportTextPrefix, Settings.FdsReportPrefixNonNumericStrings);
        }

        /// <summary>
        /// Transforms output values in ALVATEC Reports that would otherwise be converted to numbers to strings.
        /// This is the best way we can think of to decrease the chance of the user screwing around with the data and
        /// thinking that they're seeing real ALVATEC numbers :/
        /// </summary>
        /// <param name="processedTable"></param>
        /// <param name="outputData"></param>
        /// <param name="disableTextPrefix"></param>
        /// <param name="addToNonNumericStrings"></param>
        internal static void TransformAlvatecReportStrings(IProcessedTable processedTable, object[,] outputData, bool disableTextPrefix,
            bool addToNonNumericStrings = false)
        {
            bool IsDate(string value)
            {
                // A string that also parses as a number is never treated as a date, and date
                // parsing uses the current culture.
                return DateTime.TryParse(value, out var _) && !IsNumeric(value);
            }

            bool IsNumeric(string value)
            {
                // The allowed styles include no exponent and no currency symbol, so "1,234.50" and
                // "(12)" count as numeric while "1e5" and "$5" do not.
                return double.TryParse(value, NumberFormatsToPrefixWithQuote, UsCulture, out var _);
            }

            // Only AlvatecReport formulas are touched, and only while prefixing is not disabled.
            if (processedTable.FormulaType == TableFormulaType.AlvatecReport && !disableTextPrefix)
            {
                for (int rowIndex = 0; rowIndex < outputData.GetLength(0); rowIndex++)
                {
                    for (int colIndex = 0; colIndex < outputData.GetLength(1); colIndex++)
                    {
                        var item = outputData[rowIndex, colIndex] as string;
                        // Because && binds tighter than ||, a cell is prefixed in three cases. It
                        // is numeric, or it already starts with a quote, so "'x" becomes "''x". Or
                        // non-numeric prefixing is on and the cell is neither "#N/A" nor a date.
                        // Non-string cells are never changed.
                        if (item != null && (IsNumeric(item) || item.StartsWith("'")
                            || addToNonNumericStrings && item != "#N/A" && !IsDate(item)))
                        {
                            outputData[rowIndex, colIndex] = "'" + item;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Chunk offsets count data cells only, so any gaps before the chunk's start are added on.
        /// Example: ColumnOffset 4 with one column gap before index 4 places the chunk 5 columns
        /// right of TableBodyStartingCell. Offset takes the row first, then the column.
        /// </summary>
        private static ExcelRange GetStartingCellForChunkOutput(ProcessedCydaDex table, ChunkMetadata metadata)
        {
            int totalColumnOffset = metadata.ColumnOffset;
            int totalRowOffset = metadata.RowOffset;

            var colGapsInfo = table.GapInfo?.ColGaps;
            var rowGapsInfo = table.GapInfo?.RowGaps;

            totalColumnOffset += GapCalculator.NumberOfGapsBeforeIndex(colGapsInfo, metadata.ColumnOffset);
            totalRowOffset += GapCalculator.NumberOfGapsBeforeIndex(rowGapsInfo, metadata.RowOffset);

            return table.TableBodyStartingCell.Offset[totalRowOffset, totalColumnOffset];
        }

        /// <summary>
        /// The body is always cleared, and each label range only when its output flag is set.
        /// ClearContents removes values and formulas but keeps cell formatting.
        /// </summary>
        public static void ClearOutputAndLabelRanges(IProcessedTable table)
        {
            ClearRanges(table.DataOutputInfo.TableBody);

            if (table.DataOutputInfo.ShouldOutputXAxisLabels)
            {
                ClearRanges(table.DataOutputInfo.XAxisLabel);
            }

            if (table.DataOutputInfo.ShouldOutputYAxisLabels)
            {
                ClearRanges(table.DataOutputInfo.YAxisLabel);
            }
        }

        private static void ClearRanges(List<OutputBlockAndOffsets> rangeAndOffsets)
        {
            foreach (var blockAndOffsetInfo in rangeAndOffsets)
            {
                blockAndOffsetInfo.OutputRange.ClearContents();
            }
        }

        private static void OutputLabels(IProcessedTable processedTable, IStachData table)
        {
            if (!processedTable.DataOutputInfo.ShouldOutputXAxisLabels &&
                !processedTable.DataOutputInfo.ShouldOutputYAxisLabels)
            {
                return;
            }

            if (processedTable.DataOutputInfo.ShouldOutputXAxisLabels)
            {
                object[,] xAxisLabelData;
                List<OutputBlockAndOffsets> xLabelOutputBlocksInfo;
                OutputRangeFormat headerFormat = null;
                if (processedTable is ProcessedRefreshableReport)
                {
                    // Refreshable reports write their header grid unchanged, as a single block at
                    // XAxisLabelStartingCell with the header number format. Points are (column,
                    // row), so 2 header rows by 3 columns end at (2,1).
                    int rowCount = table.Headers.GetLength(0);
                    int colCount = table.Headers.GetLength(1);
                    var offsets = new OutputAndDataOffsets(new Point(0, 0), new Point(0, 0), new Point(colCount - 1, rowCount - 1));
                    xLabelOutputBlocksInfo = new List<OutputBlockAndOffsets> {new OutputBlockAndOffsets(processedTable.XAxisLabelStartingCell, offsets)};

                    xAxisLabelData = table.Headers;

                    var formatInfo = new StachHeaderFormatInfo((StachData) table);
                    headerFormat = new OutputRangeFormat(false, formatInfo);
                }
                else
                {
                    // Other tables write one row of column labels, without a number format and
                    // skipping the rowLabels column.
                    var labels = GetXAxisLabels(table, processedTable.UseNamesAsLabelsIfDescriptionIsBlank);
                    xAxisLabelData = Get2dOutputDataForLabels(TableAxis.X, labels);

                    xLabelOutputBlocksInfo = processedTable.HasSet
                        ? OffSetCalculator.GetOutputBlocksInfo(processedTable, ProcessedCydaDex.OutputArea.XAxisLabel, new Size(xAxisLabelData.GetLength(1), 1))
                        : processedTable.DataOutputInfo.XAxisLabel;
                }

                WriteDataAndApplyFormatsToRange(xAxisLabelData, xLabelOutputBlocksInfo, headerFormat);
            }

            if (processedTable.DataOutputInfo.ShouldOutputYAxisLabels)
            {
                // Y labels are written only when the data has a rowLabels column, and they get no
                // number format.
                var labels = GetYAxisLabels(table);
                if (labels != null)
                {
                    var yAxisLabelData = Get2dOutputDataForLabels(TableAxis.Y, labels);
                    var yLabelOutputBlocksInfo = processedTable.HasSet
                        ? OffSetCalculator.GetOutputBlocksInfo(processedTable, ProcessedCydaDex.OutputArea.YAxisLabel, new Size(1, yAxisLabelData.GetLength(0)))
                        : processedTable.DataOutputInfo.YAxisLabel;

                    WriteDataAndApplyFormatsToRange(yAxisLabelData, yLabelOutputBlocksInfo);
                }
            }
        }

        private static string[] GetYAxisLabels(IStachData table)
        {
            // yAxisLabels for CydaDexs are conventionally direct data streams; so if no y axis is found, no labels should be returned
            var containsYAxisLabels = table.ColumnIDs.Contains("rowLabels");
            if (!containsYAxisLabels)
            {
                return null;
            }

            return table.ColumnDataForId("rowLabels").Select(label => label.ToString()).ToArray();
        }

        private static string[] GetXAxisLabels(IStachData table, bool useNameIfNoDescription)
        {
            // Don't output the axis label column as the x labels if there is one
            int rowLabelsColumnIndex = Array.IndexOf(table.ColumnIDs, "rowLabels");
            return table.ColumnLabels(useNameIfNoDescription).Where((label, i) => i != rowLabelsColumnIndex).ToArray();
        }

        private static object[,] GetCydaDexData(IStachData table)
        {
            int rowLabelsColumnIndex = Array.IndexOf(table.ColumnIDs, "rowLabels");
            if (rowLabelsColumnIndex != -1) // -1 means the column wasn't found
            {
                // Keeps every row and only the columns after rowLabels, through the last one.
                // Example: ColumnIDs [rowLabels, a, b] gives index 0, so columns 1 to 2.
                return table.Values.Slice(0, table.RowCount - 1, rowLabelsColumnIndex + 1, table.ColCount - 1);
            }

            // Clone makes a shallow copy, so the in-place transforms in WriteOutChunk leave
            // table.Values unchanged.
            return (object[,])table.Values.Clone();
        }
    }
}
