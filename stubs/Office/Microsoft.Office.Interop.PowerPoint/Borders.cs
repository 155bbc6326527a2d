// Stands in for Office (PowerPoint): the borders of a table cell (top, left, bottom, right and the two diagonals), and
// the class behind it.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("2A6C9E4F-1D83-4B70-8E5C-B3F7A1D9C264")]
    public interface Borders
    {
        int Count { get; }

        [IndexerName("_Default")]
        LineFormat this[PpBorderType BorderType] { get; }
    }

    public class BordersClass : Borders
    {
        private readonly Dictionary<PpBorderType, LineFormatClass> _borders = new Dictionary<PpBorderType, LineFormatClass>();

        /// <summary>Black borders a point wide; the diagonals are hidden.</summary>
        internal BordersClass(Func<MsoThemeColorIndex, int?> theme)
        {
            foreach (PpBorderType side in Enum.GetValues(typeof(PpBorderType)))
            {
                bool diagonal = side == PpBorderType.ppBorderDiagonalDown || side == PpBorderType.ppBorderDiagonalUp;
                _borders[side] = new LineFormatClass(0, 1, !diagonal, theme);
            }
        }

        public int Count => _borders.Count;

        [IndexerName("_Default")]
        public LineFormat this[PpBorderType BorderType] => _borders.TryGetValue(BorderType, out var border) ? border : throw new COMException("No border " + BorderType + ".");
    }
}
