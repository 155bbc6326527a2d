// Stands in for Office (PowerPoint): the text of a text frame, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("CF068D8C-0996-48FE-9A2B-B65A04C2B724")]
    public interface TextRange
    {
        string Text { get; set; }
    }

    public class TextRangeClass : TextRange
    {
        private string _text = "";

        public string Text
        {
            get => _text;
            set => _text = value ?? "";
        }
    }
}
