// Stands in for Office (PowerPoint): a presentation's print options (hidden slides printed or not, which slides print),
// kept as set.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9EDCF738-63B7-4D2A-AD0A-C888C031FDEB")]
    public interface PrintOptions
    {
        MsoTriState PrintHiddenSlides { get; set; }
        PpPrintRangeType RangeType { get; set; }
    }

    public class PrintOptionsClass : PrintOptions
    {
        public MsoTriState PrintHiddenSlides { get; set; } = MsoTriState.msoFalse;
        public PpPrintRangeType RangeType { get; set; } = PpPrintRangeType.ppPrintAll;
    }
}
