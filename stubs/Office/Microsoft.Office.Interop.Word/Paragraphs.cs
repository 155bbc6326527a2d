// Stands in for Office (Word): the paragraphs of a range, every paragraph the range touches.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("EF1030B6-5A11-4497-BD83-5BB0FB2D5A35")]
    public interface Paragraphs : IEnumerable
    {
        int Count { get; }

        /// <summary>The paragraph at the 1-based index.</summary>
        [IndexerName("_Default")]
        Paragraph this[int Index] { get; }
    }

    public class ParagraphsClass : Paragraphs
    {
        private readonly List<Paragraph> _paragraphs;

        internal ParagraphsClass(List<Paragraph> paragraphs)
        {
            _paragraphs = paragraphs;
        }

        public int Count => _paragraphs.Count;

        [IndexerName("_Default")]
        public Paragraph this[int Index] => Index >= 1 && Index <= Count ? _paragraphs[Index - 1] : throw new COMException("The requested member of the collection does not exist.");

        public IEnumerator GetEnumerator() => _paragraphs.GetEnumerator();
    }
}
