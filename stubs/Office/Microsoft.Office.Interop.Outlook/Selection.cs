// Stands in for Office (Outlook): the items selected in an explorer, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>
    /// Selected items are kept in a plain list and read by one-based int position.
    /// </summary>
    [ComImport, Guid("BB34E9AF-7A77-4B94-918C-2D4F4895844B")]
    public interface Selection : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        dynamic this[object Index] { get; }

        dynamic Item(object Index);
    }

    public class SelectionClass : Selection
    {
        public dynamic Item(object Index) => this[Index];

        internal readonly List<object> List = new List<object>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public dynamic this[object Index] => Index is int position && position >= 1 && position <= Count
            ? List[position - 1]
            : throw new COMException("No selected item " + Index + ".");

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
