/*
 * Holds the output blocks for a table body and its two label axes. A null label list means those
 * labels are not written.
 */
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class OutputInfo
    {
        public List<OutputBlockAndOffsets> TableBody;
        public List<OutputBlockAndOffsets> XAxisLabel;
        public List<OutputBlockAndOffsets> YAxisLabel;

        public bool ShouldOutputXAxisLabels => XAxisLabel != null;
        public bool ShouldOutputYAxisLabels => YAxisLabel != null;
    }
}
