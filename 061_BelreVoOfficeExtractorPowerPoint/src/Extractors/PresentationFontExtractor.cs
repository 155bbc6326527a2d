/*
 * Turns a PowerPoint Fonts collection into a list of PresentationFont entries, each holding a
 * font's name and whether it is embedded. A null collection, or a count that is unreadable, zero
 * or negative, gives null instead of a list.
 */
using System.Linq;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class PresentationFontExtractor
    {
        public static IList<PresentationFont> ExtractFonts(Fonts fonts)
        {
            if (fonts == null)
            {
                return null;
            }
            var count = ComSafeAccessor.TryGetAsNullable(() => fonts.Count);
            if (count is null or <= 0)
            {
                return null;
            }
            var presentationFonts = new List<PresentationFont>();
            // Fonts are read by 1-based index and unreadable ones are skipped. Embedded is true
            // only for msoTrue, false for any other readable value, and null when it can't be
            // read.
            for (int i = 1; i <= count; i++)
            {
                var index = i;
                var interopFont = ComSafeAccessor.TryGet(() => fonts[index]);
                if (interopFont != null)
                {
                    presentationFonts.Add(new PresentationFont
                    {
                        Name = ComSafeAccessor.TryGet(() => interopFont.Name),
                        Embedded = ComSafeAccessor.TryGetAsNullable(() => interopFont.Embedded)?.Equals(Microsoft.Office.Core.MsoTriState.msoTrue),
                    });
                }
            }
            return presentationFonts;
        }
    }
}
