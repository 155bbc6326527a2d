using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class GapCalculator
    {
        /// <summary>
        /// Counts gaps passed while walking output positions until offset + 1 non-gap positions are
        /// seen; e.g. gaps {1,5,9} and offset 3 returns 1, because positions 0,2,3,4 are data.
        /// </summary>
        public static int NumberOfGapsBeforeIndex(int[] gaps, int offset)
        {
            // Duplicate gap entries collapse in the set and are counted once.
            HashSet<int> gapHash = new HashSet<int>(gaps);
            int gapCount = 0;
            int i;
            int rowIndex;

            for (i = 0, rowIndex = 0; rowIndex <= offset; ++i)
            {
                // is 'i' a index of a gap (i.e. a offset row)?
                if (gapHash.Contains(i))
                {
                    // Gap is 'i' -- update countHolder, don't increment index
                    ++gapCount;
                }
                else
                {
                    // Gap is NOT 'i' -- increment index, but don't change count
                    ++rowIndex;
                }
            }

            return gapCount;
        }

        public static IGapInfo RelativeGapInfoForChunk(IGapInfo tableGapInfo, IChunkMetadata metadata)
        {
            //It's easiest to mess about using a concept of the "X Axis" and the "Y Axis", rather than the column & row; I can work under the ASSUMPTION
            //that the gap information is always valid in this regard, rather than constantly having to toggle for the definition of row, column
            
            //We're going to take the gaps (including pad) -- like 1,5,9 and turn it into 1,4,8 -- "virtual gaps" -- to aid calculations later
            int xAxisOffset = GapCalculator.NumberOfGapsBeforeIndex(tableGapInfo.ColGaps, metadata.ColumnOffset) + metadata.ColumnOffset;
            int yAxisOffset = GapCalculator.NumberOfGapsBeforeIndex(tableGapInfo.RowGaps, metadata.RowOffset) + metadata.RowOffset;

            //So... lets do some voodoo to turn this into "relative gaps" for future output, and, as we process each index, virtual gap points can stay in sync
            //i.e. our 'real' gaps at 1,5,9 will now have values of 1,3,5 since we've took away the virtual offset from all values greater than x-axis offset
            //then we calculate our relative gap index from the full index! ooo deep! =P
            var relativeColGaps = tableGapInfo.ColGaps.Where(gapIndex => gapIndex >= xAxisOffset).Select(gapIndex => gapIndex - xAxisOffset).ToList();
            var relativeRowGaps = tableGapInfo.RowGaps.Where(gapIndex => gapIndex >= yAxisOffset).Select(gapIndex => gapIndex - yAxisOffset).ToList();

            return new ProcessedCydaDex.TableGapInfo(relativeColGaps, relativeRowGaps);
        }
    }
}
