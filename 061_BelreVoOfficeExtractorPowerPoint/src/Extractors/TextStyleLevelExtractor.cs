using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Interop.PowerPoint;
using TextStyleLevel = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.TextStyleLevel;
using TextStyleL = Microsoft.Office.Interop.PowerPoint.TextStyleLevel;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Contains a collection of extraction methods for extracting <see cref="TextStyleLevel"/> objects.
    /// </summary>
    internal static class TextStyleLevelExtractor
    {
        /// <summary>
        /// Extracts the <see cref="TextStyleLevel"/> schema object from the
        /// <paramref name="interopTextStyleLevel"/> object.
        /// </summary>
        /// <param name="level">
        /// The hierarchical level of the level.
        /// </param>
        /// <param name="interopTextStyleLevel">
        /// The object representing the Microsoft interop object to extract the data from.
        /// </param>
        /// <returns>
        /// The <see cref="TextStyleLevel"/> schema object representation of the given
        /// <paramref name="interopTextStyleLevel"/>.
        /// </returns>
        public static TextStyleLevel Extract(int level, TextStyleL interopTextStyleLevel)
        {
            // A null level is accepted; the null-conditional reads leave font and paragraph format
            // to whatever the extractors return for null input.
            TextStyleLevel v = new TextStyleLevel();
            v.Font = FontExtractor.Extract(ComSafeAccessor.TryGet(() => interopTextStyleLevel?.Font));
            v.ParagraphFormat =
                ParagraphFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopTextStyleLevel?.ParagraphFormat));
            v.Level = level;

            return v;
        }
    }
}
