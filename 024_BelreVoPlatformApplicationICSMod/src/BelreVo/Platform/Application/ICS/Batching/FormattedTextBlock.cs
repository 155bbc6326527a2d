using System.Windows;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
    /// Encapsulates the properties of a TextBlock, specifying the styles used on it.
    /// </summary>
    public class FormattedTextBlock
    {
        /// <summary>
        /// The upper left hand corner for positioning the text onto a page.
        /// </summary>
        public Point Origin { get; set; }

        /// <summary>
        /// The text to render onto a page with
        /// a particular style.
        /// </summary>
        public FormattedText Text { get; set; }

        /// <summary>
        /// Style to apply to text being rendered on
        /// to a page.
        /// </summary>
        public FontInfo Font { get; set; }
    }
}
