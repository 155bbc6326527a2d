// Stands in for Office (PowerPoint): the callout format of a callout shape. The stand-in makes no callouts, so nothing implements it; a shape that is no callout refuses it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("B804E312-F501-4A8D-8BCD-669134E6BF1F")]
    public interface CalloutFormat
    {
        MsoTriState Accent { get; set; }
        MsoCalloutAngleType Angle { get; set; }
        MsoTriState AutoAttach { get; set; }
        MsoTriState AutoLength { get; }
        MsoTriState Border { get; set; }
        float Drop { get; }
        MsoCalloutDropType DropType { get; }
        float Gap { get; set; }
        float Length { get; }
        MsoCalloutType Type { get; set; }
    }
}
