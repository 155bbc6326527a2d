/*
 * Exposes a HeadersFooters set as one tri-state flag, read as bool, and four navigations: Header,
 * Footer, DateAndTime and SlideNumber. Each navigation hands a HeaderFooter object to
 * HeaderFooterDefinition.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(HeadersFooters), typeof(HeadersFootersQuery))]
    public static class HeadersFootersDefinition
    {
        /// <summary>
        /// Only msoTrue yields true, any other tri-state value yields false, and a failed read
        /// yields null.
        /// </summary>
        public static bool? DisplayOnTitleSlide(PowerPoint.HeadersFooters hf) =>
            SafeAccessor.TryGet(() => hf.DisplayOnTitleSlide, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        /// <summary>
        /// The four navigations read without a guard, so an exception from the getter is not turned
        /// into null.
        /// </summary>
        [InteropNavigation(typeof(HeaderFooterDefinition))]
        public static PowerPoint.HeaderFooter Header(PowerPoint.HeadersFooters hf) => hf.Header;

        [InteropNavigation(typeof(HeaderFooterDefinition))]
        public static PowerPoint.HeaderFooter Footer(PowerPoint.HeadersFooters hf) => hf.Footer;

        [InteropNavigation(typeof(HeaderFooterDefinition))]
        public static PowerPoint.HeaderFooter DateAndTime(PowerPoint.HeadersFooters hf) =>
            hf.DateAndTime;

        [InteropNavigation(typeof(HeaderFooterDefinition))]
        public static PowerPoint.HeaderFooter SlideNumber(PowerPoint.HeadersFooters hf) =>
            hf.SlideNumber;
    }
}
