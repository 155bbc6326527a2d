/*
 * Filters a list of cached sections by the query's compiled Where and maps each section that
 * passes to a new SlideSection. Each one carries only the requested Name, SlidesCount and
 * FirstSlideIndex. Input order is kept, and ToList runs the whole pipeline before returning, so
 * the caller gets a fully built list.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class SectionsExtractor
    {
        
        internal static IList<BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.SlideSection> ExtractSections(IReadOnlyList<ICachedSection> sections, SectionQuery query)
        {
            if (query == null)
            {
                return null;
            }

            if (sections == null)
            {
                return null;
            }

            // The filter is compiled once and shared by every section. When From gives null, every
            // section passes. An empty input gives an empty list, not null.
            CompiledSectionWhere compiledWhere = CompiledSectionWhere.From(query.Where);
            return sections.Where(cachedSection => compiledWhere == null || compiledWhere.Matches(cachedSection))
                .Select(cachedSection =>
                    {
                        SlideSection populated = new SlideSection();
						
						populated.Name = (query.Name == true) ? cachedSection.Name : null;

						populated.SlidesCount = (query.SlidesCount == true) ? cachedSection.SlidesCount : null;

						populated.FirstSlideIndex = (query.FirstSlideIndex == true) ? cachedSection.FirstSlideIndex : null;


                        return populated;
                    })
                .ToList();
        }
    }
}
