// Stands in for Office (PowerPoint): a table cell, whose shape holds its text and fill, with its borders; and the
// class behind it.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9BBCAD33-DF6D-4D3A-88B5-FFFD81BA359A")]
    public interface Cell
    {
        Shape Shape { get; }
        Borders Borders { get; }

        /// <summary>Whether the cell is selected; the stand-in selects no cells.</summary>
        bool Selected { get; }
    }

    public class CellClass : Cell
    {
        internal CellClass(Func<MsoThemeColorIndex, int?> theme)
        {
            Shape = ShapeClass.ForCell(theme);
            Borders = new BordersClass(theme);
        }

        public Shape Shape { get; }
        public Borders Borders { get; }
        public bool Selected => false;
    }
}
