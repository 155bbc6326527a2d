/*
 * State handed to shape operations for one shape: two consumed flags and the scratch presentation.
 */
using BelreVo.Utilities.Office.OiRemote.PowerPoint;

namespace BelreVo.Utilities.Office.Finster.Types
{
    class ParseContext
    {
        public bool TextConsumed { get; set; }
        public bool FontFormatConsumed { get; set; }
        public ScratchPresentation Scratch { get; set; }
    }
}
