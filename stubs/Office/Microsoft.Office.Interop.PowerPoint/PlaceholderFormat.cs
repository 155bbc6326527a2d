// Stands in for Office (PowerPoint): what a placeholder shape holds a place for. The stand-in's slides have no placeholders, so nothing implements it; a shape that is no placeholder refuses it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("883D60C3-0635-4EC8-AD1B-0AD273F07887")]
    public interface PlaceholderFormat
    {
        MsoShapeType ContainedType { get; }
        string Name { get; set; }
        PpPlaceholderType Type { get; }
    }
}
