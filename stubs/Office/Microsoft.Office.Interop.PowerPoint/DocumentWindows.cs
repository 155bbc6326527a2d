// Stands in for Office (PowerPoint): the windows on a presentation, and the class behind them.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9A0E3C57-B42D-4F81-A6E3-1C7D5B29F048")]
    public interface DocumentWindows : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        DocumentWindow this[int Index] { get; }
    }

    public class DocumentWindowsClass : DocumentWindows
    {
        private readonly DocumentWindowClass[] _windows;

        internal DocumentWindowsClass(params DocumentWindowClass[] windows)
        {
            _windows = windows;
        }

        public int Count => _windows.Length;

        [IndexerName("_Default")]
        public DocumentWindow this[int Index] => Index >= 1 && Index <= _windows.Length ? _windows[Index - 1] : throw new COMException("No window " + Index + ".");

        public IEnumerator GetEnumerator() => _windows.GetEnumerator();
    }
}
