// Stands in for Office (PowerPoint): the colours added to a presentation's colour choices, and the class behind it;
// a new presentation has none.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("1B7E4A9D-6C52-4F38-A0D3-8E2C5B9F1A46")]
    public interface ExtraColors : IEnumerable
    {
        int Count { get; }

        /// <summary>The RGB value of the colour at the 1-based Index.</summary>
        [IndexerName("_Default")]
        int this[int Index] { get; }
    }

    public class ExtraColorsClass : ExtraColors
    {
        private readonly List<int> _colors = new List<int>();

        public int Count => _colors.Count;

        [IndexerName("_Default")]
        public int this[int Index] => Index >= 1 && Index <= Count ? _colors[Index - 1] : throw new COMException("No extra colour " + Index + ".");

        public IEnumerator GetEnumerator() => _colors.ToArray().GetEnumerator();
    }
}
