// Stands in for Office (PowerPoint): a text style: the font and paragraph format of its five outline levels; and the
// class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3F9B6D2C-8A15-4E73-9C40-D5B2E8A1F697")]
    public interface TextStyle
    {
        TextStyleLevels Levels { get; }
    }

    public class TextStyleClass : TextStyle
    {
        /// <summary>A style whose first level has the font size first, each level below 4 points smaller, down to
        /// smallest.</summary>
        internal TextStyleClass(float first, float smallest)
        {
            Levels = new TextStyleLevelsClass(first, smallest);
        }

        public TextStyleLevels Levels { get; }
    }
}
