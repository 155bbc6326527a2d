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

        public string Text { get; private set; }

        public string CultureDependentContent => Text;

        public static bool IsNullOrEmpty(TextExtent extent) => extent == null || extent == Null || extent.Text.Length == 0;
    }
}
