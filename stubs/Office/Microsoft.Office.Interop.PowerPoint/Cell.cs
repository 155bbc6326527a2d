// Stands in for Office (PowerPoint): a table cell, whose shape holds its text, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9BBCAD33-DF6D-4D3A-88B5-FFFD81BA359A")]
    public interface Cell
    {
        Shape Shape { get; }

        /// <summary>Whether the cell is selected; the stand-in selects no cells.</summary>
        bool Selected { get; }
    }

    public class CellClass : Cell
    {
        public Shape Shape { get; } = ShapeClass.ForCell();
        public bool Selected => false;
    }
}
