using SDMUtilities.Models;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// A piece of text selected in a source document; its text is what is exported and what the
    /// number format parser reads. <see cref="Null"/> stands for no selection.
    /// </summary>
    public class TextExtent : ICultureDependent
    {
        public static readonly TextExtent Null = new TextExtent();

        private TextExtent()
        {
            Text = string.Empty;
        }

        public TextExtent(string text, PageRect location, int pageRotation)
        {
            Text = text ?? string.Empty;
            Location = location;
            PageRotation = pageRotation;
        }

        public string Text { get; private set; }

        /// <summary>Where the text stands: its page and its rectangle on that page.</summary>
        public PageRect Location { get; private set; }

        public int PageRotation { get; private set; }

        public int PageNumber => Location.Page;

        public string CultureDependentContent => Text;

        public static bool IsNullOrEmpty(TextExtent extent) => extent == null || extent == Null || extent.Text.Length == 0;
    }
}
