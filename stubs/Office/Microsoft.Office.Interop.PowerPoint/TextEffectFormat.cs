// Stands in for Office (PowerPoint): the text of a WordArt shape. The stand-in makes no WordArt, so nothing implements it; a shape that is none refuses it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("6EAB1E6B-5423-47FF-A493-EBB02CF9E67B")]
    public interface TextEffectFormat
    {
        MsoTriState FontBold { get; set; }
        MsoTriState FontItalic { get; set; }
        string FontName { get; set; }
        float FontSize { get; set; }
        MsoTriState KernedPairs { get; set; }
        MsoTriState NormalizedHeight { get; set; }
        MsoTriState RotatedChars { get; set; }
        float Tracking { get; set; }
    }
}
