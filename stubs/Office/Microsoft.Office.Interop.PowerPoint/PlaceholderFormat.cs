// Stands in for Office (PowerPoint): what a placeholder shape holds a place for. The stand-in's slides get a title placeholder from Shapes.AddTitle; a shape that is no placeholder refuses it.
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

    public class PlaceholderFormatClass : PlaceholderFormat
    {
        internal PlaceholderFormatClass(PpPlaceholderType type) => Type = type;

        public MsoShapeType ContainedType => MsoShapeType.msoAutoShape;
        public string Name { get; set; }
        public PpPlaceholderType Type { get; }
    }
}
