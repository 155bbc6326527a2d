// Stands in for Office (PowerPoint): a set of slides, as a selection gives it, and the class behind it.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4271C14A-8535-423B-90C6-8843A9A223BC")]
    public interface SlideRange : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Slide this[object Index] { get; }

        /// <summary>As the indexer, for callers that name the member.</summary>
        Slide Item(object Index);

        /// <summary>Selects the slides; the stand-in selects the first of them.</summary>
        void Select();

        /// <summary>The shapes of the range's one slide.</summary>
        Shapes Shapes { get; }
    }

    public class SlideRangeClass : SlideRange
    {
        private readonly SlideClass[] _slides;

        internal SlideRangeClass(SlideClass[] slides)
        {
            _slides = slides;
        }

        public int Count => _slides.Length;

        [IndexerName("_Default")]
        public Slide this[object Index] => Index is int position && position >= 1 && position <= Count
            ? _slides[position - 1]
            : System.Array.Find(_slides, s => s.Name == Index as string) ?? throw new COMException("No slide " + Index + ".");

        public Slide Item(object Index) => this[Index];

        public void Select()
        {
            if (_slides.Length > 0)
                _slides[0].Select();
        }

        public Shapes Shapes => Count == 1 ? _slides[0].Shapes : throw new COMException("The range has more than one slide.");

        public IEnumerator GetEnumerator()
        {
            return _slides.GetEnumerator();
        }
    }
}
