using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using TextStyle = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.TextStyle;
using TextStyleLevel = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.TextStyleLevel;
using TextStyleL = Microsoft.Office.Interop.PowerPoint.TextStyleLevel;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Contains a collection of extraction methods for extracting <see cref="TextStyle"/> objects.
    /// </summary>
    internal static class TextStyleExtractor
    {
        /// <summary>
        /// Extracts the <see cref="TextStyle"/> schema object from the
        /// <paramref name="interopTextStyle"/> object.
        /// </summary>
        /// <param name="interopTextStyle">
        /// The object representing the Microsoft interop object to extract the data from.
        /// </param>
        /// <returns>
        /// The <see cref="TextStyle"/> schema object representation of the given
        /// <paramref name="interopTextStyle"/>.
        /// </returns>
        public static TextStyle Extract(Microsoft.Office.Interop.PowerPoint.TextStyle interopTextStyle)
        {
            if (interopTextStyle == null)
            {
                return null;
            }

            TextStyle v = new TextStyle();
            v.Levels = new List<TextStyleLevel>();
            // Exactly five levels are always added, numbered 1 to 5, even when a level cannot be
            // read.
            const int MaxLevels = 5;
            for (int i = 1; i <= MaxLevels; i++)
            {
                // The loop variable is copied so the lambda captures this iteration's index.
                int index = i;
                // A failed level read leaves null, which the level extractor still turns into an
                // entry holding only its level number.
                TextStyleL interopLevel = ComSafeAccessor.TryGet(() => interopTextStyle.Levels[index]);
                v.Levels.Add(TextStyleLevelExtractor.Extract(i, interopLevel));
            }

            return v;
        }
    }
}
