// Stands in for Office (PowerPoint): a presentation's designs (a new presentation has one), and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4E9A2C7B-8F13-4D60-B5A2-1C6E3D9F7B48")]
    public interface Designs : IEnumerable
    {
        int Count { get; }

        /// <summary>A design by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        Design this[object Index] { get; }
    }

    public class DesignsClass : Designs
    {
        internal readonly List<DesignClass> List = new List<DesignClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Design this[object Index]
        {
            get
            {
                DesignClass found = Index is string name
                    ? List.Find(d => d.Name == name)
                    : Index is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return found ?? throw new COMException("No design " + Index + ".");
            }
        }

        public IEnumerator GetEnumerator() => List.ToArray().GetEnumerator();
    }
}
