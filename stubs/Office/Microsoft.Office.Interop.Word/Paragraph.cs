// Stands in for Office (Word): a paragraph, its text up to and with its paragraph mark ("\r").
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("E14C2B51-9A19-49A1-86AF-910B70921F3C")]
    public interface Paragraph
    {
        Range Range { get; }
    }

    public class ParagraphClass : Paragraph
    {
        internal ParagraphClass(Range range)
        {
            Range = range;
        }

        public Range Range { get; }
    }
}
