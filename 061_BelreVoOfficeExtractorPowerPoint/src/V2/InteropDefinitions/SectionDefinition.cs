/*
 * Reads a section's name, slide count and first slide through the Properties held by a
 * SectionProxy. The proxy's Index is shifted up by one for each call, and the first-slide result
 * is shifted back down.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(SlideSection), typeof(SectionQuery))]
    public static class SectionDefinition
    {
        public static string Name(SectionProxy sp) => sp.Properties.Name(sp.Index + 1);

        public static int? SlidesCount(SectionProxy sp) =>
            sp.Properties.SlidesCount(sp.Index + 1);

        /// <summary>
        /// Index 0 queries section 1, and a FirstSlide of 4 is reported as 3. Only this read is
        /// guarded, so it gives null on failure.
        /// </summary>
        public static int? FirstSlideIndex(SectionProxy sp) =>
            SafeAccessor.TryGet(() => sp.Properties.FirstSlide(sp.Index + 1), out int ff)
            ? ff - 1
            : (int?)null;
    }
}
