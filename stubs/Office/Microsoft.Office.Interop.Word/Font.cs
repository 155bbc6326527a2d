// Stands in for Office (Word): the font of a range's text, and a range's paragraph format.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("06131A8F-49CA-4803-B762-07E069742DD3")]
    public interface Font
    {
        string Name { get; set; }
        float Size { get; set; }
        WdColor Color { get; set; }
    }

    public class FontClass : Font
    {
        /// <summary>
        /// These are fixed starting values whatever the text, while Word reads a range's font from
        /// its text.
        /// </summary>
        public string Name { get; set; } = "Calibri";
        public float Size { get; set; } = 11;
        public WdColor Color { get; set; } = WdColor.wdColorAutomatic;
    }

    [ComImport, Guid("DE8C05D8-1C8D-43ED-B846-02F163359386")]
    public interface ParagraphFormat
    {
        float SpaceBefore { get; set; }
        float SpaceAfter { get; set; }
    }

    public class ParagraphFormatClass : ParagraphFormat
    {
        public float SpaceBefore { get; set; }
        public float SpaceAfter { get; set; }
    }
}
