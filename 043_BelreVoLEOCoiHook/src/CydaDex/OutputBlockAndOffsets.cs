/*
 * Pairs a chunk's offsets with the Excel range the chunk is written to, computing that range once
 * when the object is built.
 */
using System;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class OutputBlockAndOffsets
    {
        public readonly OutputAndDataOffsets Offsets;
        public readonly Excel.Range OutputRange;

        public OutputBlockAndOffsets(Excel.Range outputStartingCell, OutputAndDataOffsets offsets)
        {
            this.Offsets = offsets ?? throw new ArgumentNullException(nameof(offsets));
            Excel.Range tempOutputRange = outputStartingCell.Offset[Offsets.OutputOffset.Y, Offsets.OutputOffset.X];
            // Spans are inclusive and Resize takes rows first. Example: DataStart (0,2) to DataEnd
            // (1,4) gives 3 rows by 2 columns.
            OutputRange = tempOutputRange.Resize[(Offsets.DataEndOffset.Y - Offsets.DataStartOffset.Y) + 1, (Offsets.DataEndOffset.X - Offsets.DataStartOffset.X) + 1];
        }
    }
}
