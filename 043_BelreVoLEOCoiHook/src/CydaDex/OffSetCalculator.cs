using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Office.Interop.Excel;
using Point = System.Drawing.Point;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class OffSetCalculator
    {
        /// <summary>
        /// Returns how far the labels sit from the data start: one column left of the input for the
        /// Y axis, one row above it for the X axis.
        /// </summary>
        public static Point GetLabelOffsetFromData(DynamicInput input, Range startingCell, TableAxis axis)
        {
            // if input is set, then offset of labels minus 3
            if (input.Type == DynamicInput.InputType.Set)
            {
                // Set inputs place labels three columns left of the data, and are only handled on
                // the Y axis.
                if (axis == TableAxis.X)
                    throw new NotSupportedException("Set input on X axis not supported");
                else
                    return new Point(-3, 0);
            }

            //input calls enough rowGaps
            int x = axis == TableAxis.X ? 0 : (input.Range.Column - startingCell.Column) - 1;
            int y = axis == TableAxis.X ? (input.Range.Row - startingCell.Row) - 1 : 0;

            return new Point(x, y);
        }

        public static List<OutputBlockAndOffsets> GetOutputBlocksInfo(IProcessedTable processedTable, ProcessedCydaDex.OutputArea targetedArea,
            Size inputSizes)
        {
            Range outputStartingCell;
            if (targetedArea == ProcessedCydaDex.OutputArea.TableBody)
                outputStartingCell = processedTable.TableBodyStartingCell;
            else
                outputStartingCell = targetedArea == ProcessedCydaDex.OutputArea.XAxisLabel
                    ? processedTable.XAxisLabelStartingCell
                    : processedTable.YAxisLabelStartingCell;

            if (processedTable.GapInfo.RowGaps.Length == 0 && processedTable.GapInfo.ColGaps.Length == 0)
            {
                // widths need to be 1, because one chunk is not a but in its length
                int xDataWidth = targetedArea == ProcessedCydaDex.OutputArea.YAxisLabel ? (1) : (inputSizes.Width);
                int yDataWidth = targetedArea == ProcessedCydaDex.OutputArea.XAxisLabel ? (1) : (inputSizes.Height);

                OutputAndDataOffsets singleOutputDataInfo = new
                    OutputAndDataOffsets(new Point(0, 0), new Point(0, 0),
                    new Point(xDataWidth - 1, yDataWidth - 1));
                return new List<OutputBlockAndOffsets>() { new OutputBlockAndOffsets(outputStartingCell, singleOutputDataInfo) };
            }

            // The padded end marks one past the last grid position, counting data and gap cells
            // together.
            int columnMax = inputSizes.Width + processedTable.GapInfo.ColGaps.Length;
            int rowMax = inputSizes.Height + processedTable.GapInfo.RowGaps.Length;

            // Label areas lie along only one axis, so the other axis gets a single pad of 1,
            // meaning one row or column in a single block.
            List<int> colGapsWithPad = targetedArea == ProcessedCydaDex.OutputArea.YAxisLabel ? new List<int> { 1 } : GetPaddedAndSortedGaps(processedTable.GapInfo.ColGaps, columnMax);
            List<int> rowGapsWithPad = targetedArea == ProcessedCydaDex.OutputArea.XAxisLabel ? new List<int> { 1 } : GetPaddedAndSortedGaps(processedTable.GapInfo.RowGaps, rowMax);
            List<OutputAndDataOffsets> outputDataInfo = GetOutputAndDataOffsets(colGapsWithPad, rowGapsWithPad);
            List<OutputBlockAndOffsets> outputAndHelpersInfo = new List<OutputBlockAndOffsets>();
            foreach (var entity in outputDataInfo)
            {
                outputAndHelpersInfo.Add(new OutputBlockAndOffsets(outputStartingCell, entity));
            }

            return outputAndHelpersInfo;
        }

        /// <summary>
        /// Index -1 returns -1 so the first entry is contiguous only if it equals 0, i.e. the table
        /// starts with a gap.
        /// </summary>
        private static int TryGetGapsWithPad(int index, List<int> paddings)
        {
            if (index < 0)
            {
                return -1;
            }
            return paddings[index];
        }

        /// <summary>
        /// Uses existing pad/gap information to determine if this row or column is contiguous with the prior row or column.
        /// A contiguous row or column has no gap between itself and the last row or column.
        /// If a gap did exist, we wouldn't need to paint another row or column, because the prior one was contiguous with that gap
        /// and could be widened (like an HTML table) to match.
        /// </summary>
        /// <param name="index">Current Index to check for contiguous rule.</param>
        /// <param name="gaps">Column Gaps Array</param>
        /// <returns>True, if index+1 is NOT a column/row that we need to paint</returns>
        private static bool IsContiguousGapWithPriorIndex(int index, List<int> gaps)
        {
            // A gap right after the previous gap (or a leading gap at 0) bounds no data, so no
            // block starts there.
            return TryGetGapsWithPad(index, gaps) == TryGetGapsWithPad(index - 1, gaps) + 1;
        }

        /// <summary>
        /// Helper used to determine sizes and locations for us to paint Chunks (Fragments) of the CYDADEX Table onto
        /// the excel grid.
        /// </summary>
        /// <param name="colGapsWithPad">Copy of the Gaps array, with one extra entry representing the last column in the table</param>
        /// <param name="rowGapsWithPad">Copy of the Gaps array, with one extra entry representing the last row in the table</param>
        /// <returns></returns>
        public static List<OutputAndDataOffsets> GetOutputAndDataOffsets(List<int> colGapsWithPad, List<int> rowGapsWithPad)
        {
            #region Edge Case
            // Both lists empty returns null rather than an empty list; callers always pass padded
            // lists.
            if (colGapsWithPad.Count == 0 && rowGapsWithPad.Count == 0)
            {
                return null;
            }
            #endregion

            var chunksToBePainted = new List<OutputAndDataOffsets>();
            /*** Iterate Columns, and for each unique widthOffset, iterate rows to create the heightOffsets that match up... 
             * This will create the first row all at once (cols[0,1,2,3,4,...],rows[0])
             * Then, it will create the 2nd row out to the cols width (cols[0,1,2,3,4,...],rows[1]) the following row after that...
             ***/
            for (int xOffsetIndex = 0; xOffsetIndex < colGapsWithPad.Count; xOffsetIndex++)
            {
                // Is next index a contiguous column with this one, and thus should be combined?
                if (IsContiguousGapWithPriorIndex(xOffsetIndex, colGapsWithPad))
                {
                    // yes, contiguous with previous, widen previous by one (don't need to paint this one)
                }
                else // No, index+1 is a new column
                {
                    for (int yOffsetIndex = 0; yOffsetIndex < rowGapsWithPad.Count; yOffsetIndex++)
                    {
                        // Next index is a contiguous row...
                        if (IsContiguousGapWithPriorIndex(yOffsetIndex, rowGapsWithPad))
                        {
                            // yes, we will contiguite with previous row, just widen our height
                        }
                        // No, index+1 is a new row
                        else
                        {
                            // Calculate the start and beginning x/y input offsets...
                            int xDataStart;
                            int yDataStart;
                            int outputRowStart;
                            int outputColStart;

                            // Is this the First Column? Then it should always be 0... 
                            if (xOffsetIndex == 0)
                            {
                                xDataStart = 0;
                                outputRowStart = 0;
                            }
                            // No, take prior gaps and - by the number of prior chunks (cols/rows) to get, the "virtual start"... plus 1 to get our "real start"
                            // Visual explination...   Prior Gap is at 3 - Last row started at 1 -- meaning this starts at 3-1-1 = 1, i.e. index 1,2 aka the '2 wide chunk'.  
                            else
                            {
                                // Subtracting the number of earlier gaps turns a grid position
                                // into a data index; previous gap 3 at index 1 gives data start 2.
                                xDataStart = colGapsWithPad[xOffsetIndex - 1] - (xOffsetIndex - 1);
                                // Output starts on the grid cell just after the previous gap.
                                outputRowStart = colGapsWithPad[xOffsetIndex - 1] + 1;
                            }

                            // Same cross-row rules apply for Y

                            if (yOffsetIndex == 0)
                            {
                                yDataStart = 0;
                                outputColStart = 0;
                            }
                            else
                            {
                                yDataStart = rowGapsWithPad[yOffsetIndex - 1] - (yOffsetIndex - 1);
                                outputColStart = rowGapsWithPad[yOffsetIndex - 1] + 1;
                            }

                            //Now we calculate our "real end" boundaries, again taking into account the "current offset index"... and that's it... :)
                            //Visual explinatation:
                            //Gap of '3' after removing chunks is "0 1 2" so offset '2' is gap #3 already...
                            //So any given gap is one less than the amount of gaps we've already seen, thus "width" (like a column) is index - 1
                            int xDataEnd = colGapsWithPad[xOffsetIndex] - xOffsetIndex - 1;
                            int yDataEnd = rowGapsWithPad[yOffsetIndex] - yOffsetIndex - 1;

                            var chunkBuilder = new OutputAndDataOffsets(new Point(outputRowStart, outputColStart), new Point(xDataStart, yDataStart), new Point(xDataEnd, yDataEnd));
                            chunksToBePainted.Add(chunkBuilder);
                        }
                    }
                }
            }

            return chunksToBePainted;
        }

        /// <summary>
        /// The pad is sorted along with the gaps, so it ends up last only when it is at least as
        /// large as every gap.
        /// </summary>
        private static List<int> GetPaddedAndSortedGaps(int[] gaps, int pad)
        {
            List<int> copy = new List<int>(gaps) { pad };
            copy.Sort();

            // Pad should be at end now...
            return copy;
        }
    }
}
