/*
 * Reads a presentation's section properties into a list of Section entries holding each section's
 * name, slide count and zero-based first slide index. It returns null when the collection is
 * missing or its count is unreadable, zero or negative.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class SectionsExtractor
    {
        public static IList<Section> ExtractSections(SectionProperties sectionProperties)
        {
            if (sectionProperties == null)
            {
                return null;
            }

            var count = ComSafeAccessor.TryGetAsNullable(() => sectionProperties.Count);

            if (count is null or <= 0)
            {
                return null;
            }

            var sections = new List<Section>();

            // Sections are read by 1-based index, and every section is added even when some of its
            // fields can't be read.
            for (int i = 1; i <= count; i++)
            {
                var index = i;

                // FirstSlide is one-based, and -1 becomes null. A FirstSlide of 3 gives a
                // FirstSlideIndex of 2, while an unreadable value stays null because null minus 1
                // is null.
                var section = new Section
                {
                    Name = ComSafeAccessor.TryGet(() => sectionProperties.Name(index)),
                    SlidesCount = ComSafeAccessor.TryGetAsNullable(() => sectionProperties.SlidesCount(index)),
                    FirstSlideIndex = ComSafeAccessor.TryGetAsNullable(() => sectionProperties.FirstSlide(index)) is var firstSlide && firstSlide != -1 ? firstSlide - 1 : null
                };

                sections.Add(section);
            }

            return sections;
        }
    }
}
