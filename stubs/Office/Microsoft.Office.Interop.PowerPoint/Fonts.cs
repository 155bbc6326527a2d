// Stands in for Office (PowerPoint): the fonts a presentation's text uses, and the class behind it; none is embedded.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("B2D6F9A4-5E31-4C87-9A0B-3C8E1D7F4B62")]
    public interface Fonts : IEnumerable
    {
        int Count { get; }

        /// <summary>A font by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        Font this[object Index] { get; }
    }

    public class FontsClass : Fonts
    {
        private readonly Func<IEnumerable<string>> _names;

        /// <summary>The fonts named by names, each once, in the order they first come.</summary>
        internal FontsClass(Func<IEnumerable<string>> names)
        {
            _names = names;
        }

        private List<Font> List => _names().Where(n => !string.IsNullOrEmpty(n)).Distinct()
            .Select(n => (Font)new FontClass(new Font2Class(new FontState { Name = n }, f => { }))).ToList();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Font this[object Index]
        {
            get
            {
                var fonts = List;
                Font found = Index is string name ? fonts.Find(f => f.Name == name)
                    : Index is int position && position >= 1 && position <= fonts.Count ? fonts[position - 1] : null;
                return found ?? throw new COMException("No font " + Index + ".");
            }
        }

        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }
}
