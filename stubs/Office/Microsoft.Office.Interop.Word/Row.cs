// Stands in for Office (Word): a table's row, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("59975646-2F34-46EE-B26E-3DE6737313AA")]
    public interface Row
    {
        int Index { get; }

        /// <summary>The row's height in points.</summary>
        float Height { get; set; }
    }

    public class RowClass : Row
    {
        private readonly float[] _heights;

        internal RowClass(float[] heights, int index)
        {
            _heights = heights;
            Index = index;
        }

        public int Index { get; }

        public float Height
        {
            get => _heights[Index - 1];
            set => _heights[Index - 1] = value;
        }
    }
}
