/*
 * Maps a PowerPoint interop Slide onto the V2 schema Slide, paired with SlidesQuery. Members
 * return slide values, tags, related COM objects for other definitions, and the slide's top-level
 * shapes. SlideMaster is marked excluded but its name is what CustomLayout and Shapes list in
 * PassContext, each passed on as parentMaster, so layouts and shapes reached from a slide carry
 * their master alongside.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Slide), typeof(SlidesQuery))]
    public static class SlideDefinition
    {
        /// <summary>
        /// A context value with no reference type or accessor logic; the class supplies no value
        /// for it.
        /// </summary>
        [InteropContext]
        public static int? Index { get; }

        public static int? SlideId(Slide s) => s.SlideID;
        public static string Name(Slide s) => s.Name;
        public static int? SlideNumber(Slide s) => s.SlideNumber;
        public static SlideLayoutType? Layout(Slide s) => SlideEnumConverter.ConvertSlideLayoutType(s.Layout);

        [InteropNavigation(typeof(DesignDefinition))]
        public static Design Design(Slide s) => s.Design;

        /// <summary>
        /// Read through Design rather than from the slide directly; excluded by attribute while
        /// still serving as the SlideMaster context named below.
        /// </summary>
        [InteropExclude]
        [InteropNavigation(typeof(MasterDefinition))]
        public static Master SlideMaster(Slide s) => s.Design.SlideMaster;

        [InteropNavigation(
            typeof(CustomLayoutDefinition),
            PassContext = new[] { "SlideMaster" },
            PassContextAs = new[] { "parentMaster" }
        )]
        public static CustomLayout CustomLayout(Slide s) => s.CustomLayout;

        // --- Nested Collections ---
        [InteropCollection(typeof(TagDefinition))]
        public static IEnumerable<TagEntry> Tags(Slide s)
        {
            // Same tag reading as ShapeDefinition.Tags: a failed read of Tags or Count yields no
            // tags.
            if (!SafeAccessor.TryGet(() => s.Tags, out var tags)) yield break;
            if (!SafeAccessor.TryGet(() => tags.Count, out var count)) yield break;

            // Tags are 1-based; the loop covers 1 through Count inclusive.
            for (var i = 1; i <= count; i++)
            {
                // Per-iteration copy so each lambda captures its own index.
                var idx = i;
                if (SafeAccessor.TryGet(() => tags.Name(idx), out string tagName))
                {
                    SafeAccessor.TryGet(() => tags.Value(idx), out string tagValue);
                    // Upper-cased with the invariant culture, so "owner" is yielded as "OWNER"; a
                    // failed value read still yields the entry.
                    yield return new TagEntry(tagName.ToUpperInvariant(), tagValue);
                }
            }
        }

        // --- Hidden is a transition property on Slide, not Shape ---
        public static bool? Hidden(Slide s) => s.SlideShowTransition.Hidden == Microsoft.Office.Core.MsoTriState.msoTrue;
        /// <summary>
        /// Only msoTrue counts as true; any other tri-state value gives false, never null.
        /// </summary>
        public static bool? DisplayMasterShapes(Slide s) => s.DisplayMasterShapes == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? FollowMasterBackground(Slide s) => s.FollowMasterBackground == Microsoft.Office.Core.MsoTriState.msoTrue;

        /// <summary>
        /// Navigates to the Fill of the slide's Background, not to the Background shape itself.
        /// </summary>
        [InteropNavigation(typeof(FillFormatDefinition))]
        public static FillFormat Background(Slide s) => s.Background.Fill;

        [InteropNavigation(typeof(HeadersFootersDefinition))]
        public static HeadersFooters HeadersFooters(Slide s) => s.HeadersFooters;

        /// <summary>
        /// Item 1 of the NotesPage range is the slide handed to NotesPageDefinition.
        /// </summary>
        [InteropNavigation(typeof(NotesPageDefinition))]
        public static Slide NotesPage(Slide s) => s.NotesPage[1];

        [InteropCollection(
            typeof(ShapeDefinition),
            PassSelf = "parentSlide",
            PassContext = new[] { "SlideMaster" },
            PassContextAs = new[] { "parentMaster" }
        )]
        public static IEnumerable<Shape> Shapes(Slide s)
        {
            // If the Shapes collection cannot be read the slide yields no shapes.
            if (!SafeAccessor.TryGet(() => s.Shapes, out Shapes shapes))
                yield break;

            // Null entries are skipped; each shape is handed on with this slide as parentSlide.
            foreach (Shape shape in shapes)
                if (shape != null) yield return shape;
        }
    }
}
