/*
 * Turns one PowerPoint interop slide into the schema Slide. Extract first reads the identifying,
 * master, layout and visibility properties through ComSafeAccessor, whatever the filter says. It
 * then asks ShouldExtract about each heavier group (headers and footers, background, tags, shapes,
 * notes page) and hands each allowed group to its own extractor. Shapes also pass through the
 * interop Filter extension and ShapeExtractor, keyed by the slide ID as a string. A null filter
 * lets every group through.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Slide = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Slide;
using Master = Microsoft.Office.Interop.PowerPoint.Master;
using Shape = Microsoft.Office.Interop.PowerPoint.Shape;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    ///     Object for extracting data about a slide.
    /// </summary>
    internal static class SlideExtractor
    {
        /// <summary>
        ///     Extracts data about the specified interop slide.
        /// </summary>
        /// <param name="interopSlide">The slide to extract.</param>
        /// <param name="options">The options specifying the filtering to use.</param>
        /// <param name="notesMaster">(Optional) The notes master for the parent presentation.</param>
        /// <returns>The slide schema.</returns>
        public static Slide Extract(Microsoft.Office.Interop.PowerPoint.Slide interopSlide,
            ExtractorFilterOptions options, Master notesMaster = null)
        {
            // May be null; ShouldExtract then allows every group, and filter?.Shapes below passes
            // null on to ShapeExtractor.
            var filter = options.SlidesFilter;

            // Tri-state values become bool? through Equals(msoTrue): msoTrue gives true, msoFalse
            // or any other state gives false, and a read that yields no value stays null through
            // the ?. operator. Layout is converted only when a value was read.
            var schemaSlide = new Slide
            {
                SlideId = ComSafeAccessor.TryGetAsNullable(() => interopSlide.SlideID),
                Name = ComSafeAccessor.TryGet(() => interopSlide.Name),
                SlideNumber = ComSafeAccessor.TryGetAsNullable(() => interopSlide.SlideNumber),
                Layout = ComSafeAccessor
                    .TryGetAsNullable(() => interopSlide.Layout)
                    .ConvertIfHasValue(SlideEnumConverter.ConvertSlideLayoutType),
                SlideMasterName = ComSafeAccessor.TryGet(() => interopSlide.Master.Name),
                DesignName = ComSafeAccessor.TryGet(() => interopSlide.Master.Design.Name),
                CustomLayoutName = ComSafeAccessor.TryGet(() => interopSlide.CustomLayout.Name),

                // Transition
                Hidden = ComSafeAccessor.TryGetAsNullable(() => interopSlide.SlideShowTransition.Hidden)?.Equals(MsoTriState.msoTrue),

                // Master
                DisplayMasterShapes = ComSafeAccessor.TryGetAsNullable(() => interopSlide.DisplayMasterShapes)?.Equals(MsoTriState.msoTrue),
                FollowMasterBackground = ComSafeAccessor.TryGetAsNullable(() => interopSlide.FollowMasterBackground)?.Equals(MsoTriState.msoTrue),
            };

            // Each group below is read only when the filter allows it; a skipped group leaves its
            // property unassigned on the schema slide.
            if (ShouldExtract(filter, SlidePropertyFilterType.HeadersFooters))
            {
                schemaSlide.HeadersFooters =
                    HeadersFootersExtractor.Extract(ComSafeAccessor.TryGet(() => interopSlide.HeadersFooters));
            }

            if (ShouldExtract(filter, SlidePropertyFilterType.Background))
            {
                schemaSlide.Background =
                    FillFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopSlide.Background));
            }

            if (ShouldExtract(filter, SlidePropertyFilterType.Tags))
            {
                schemaSlide.Tags = TagsExtractor.ExtractTags(ComSafeAccessor.TryGet(() => interopSlide.Tags));
            }

            if (ShouldExtract(filter, SlidePropertyFilterType.Shapes))
            {
                var interopShapes = ComSafeAccessor.TryGet(() => interopSlide.Shapes);
                // The slide ID, not the slide number, is the key for filtering and for each shape.
                var slideIndex = ComSafeAccessor.TryGetAsNullable(() => interopSlide.SlideID)?.ToString();

                // If the ID or the shapes collection yields no value, Shapes is never assigned. An
                // assigned but empty list instead means no shape passed the filter.
                if (interopShapes != null && slideIndex != null)
                {
                    schemaSlide.Shapes = new List<Core.Schema.Shape>();
                    foreach (Shape shape in interopShapes.Filter(slideIndex, options))
                    {
                        // The slide master is read again for every shape and passed with the slide
                        // key and the shape-level filter.
                        var shapeSchema = ShapeExtractor.Extract(shape,
                            ComSafeAccessor.TryGet(() => interopSlide.Master), slideIndex, filter?.Shapes, false);
                        schemaSlide.Shapes.Add(shapeSchema);
                    }
                }
            }

            if (ShouldExtract(filter, SlidePropertyFilterType.NotesPage))
            {
                // Receives the whole interop slide rather than one of its properties, together
                // with notesMaster, which is null when the caller omits it.
                schemaSlide.NotesPage = NotesPageExtractor.Extract(interopSlide, notesMaster);
            }

            return schemaSlide;
        }

        /// <summary>
        ///		Determines if a slide property should be extracted in this context.
        /// </summary>
        /// <param name="filter">The filter which details which properties should be extracted.</param>
        /// <param name="property">The property to case.</param>
        /// <returns>True if the property should be extracted.</returns>
        private static bool ShouldExtract(SlidesFilterOptions filter, SlidePropertyFilterType property)
        {
            // Example: with filter null this returns true for HeadersFooters, Background, Tags,
            // Shapes and NotesPage alike; otherwise the filter alone decides.
            return filter == null || filter.ShouldExtract(property);
        }
    }
}
