using System.Drawing;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class OutputAndDataOffsets
    {
        /// <summary>
        /// X is the column and Y the row, both relative to the area's starting cell.
        /// </summary>
        public readonly Point OutputOffset;     // Where is data snippet going to go on output
        public readonly Point DataStartOffset;  // Offset for where our data snippet (i.e. chunk) will start in the 2-d raw data array from API
        /// <summary>
        /// The end offset is inclusive, so a block's size is end minus start plus one.
        /// </summary>
        public readonly Point DataEndOffset;    // Offset for where chunk will end in raw data API array

        public OutputAndDataOffsets(Point outputOffset, Point dataStartOffset, Point dataEndOffset)
        {
            this.OutputOffset = outputOffset;
            this.DataStartOffset = dataStartOffset;
            this.DataEndOffset = dataEndOffset;
        }
    }
}
