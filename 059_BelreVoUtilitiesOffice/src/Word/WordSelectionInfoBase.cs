using Microsoft.Office.Interop.Word;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Base class that describes the selection within Word.
    /// </summary>
    public abstract class WordSelectionInfoBase : OfficeSelectionInfoBase
    {
        /// <returns>The Application for which the selection object belongs.</returns>
        public override OfficeSelectionApplication Application
        {
            // Fixed to Word for every subclass.
            get { return OfficeSelectionApplication.Word; }
        }

        /// <returns>The underlying Word Interop Selection object.</returns>
        public abstract Selection WordSelection { get; }
    }
}
