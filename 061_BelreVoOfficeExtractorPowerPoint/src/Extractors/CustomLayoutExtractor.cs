/*
 * Turns one PowerPoint custom layout into the schema CustomLayout. The simple properties are
 * always read. Background, headers/footers and shapes are each taken only when the filter options
 * allow them, and a null options object allows all three. Every COM read goes through
 * ComSafeAccessor, and its results are treated as possibly null. Shapes are first narrowed by
 * LayoutShapesFilterer using the layout name and the shape filter, then each one is handed to
 * ShapeExtractor together with the owning master.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using System.Collections.Generic;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class CustomLayoutExtractor
    {
        public static CustomLayout Extract(Microsoft.Office.Interop.PowerPoint.CustomLayout interopCustomLayout, Microsoft.Office.Interop.PowerPoint.Master interopMaster, string layoutName, CustomLayoutsFilterOptions customLayoutsOptions)
        {
            var customLayout = new CustomLayout
            {
                Name = layoutName,
                DisplayMasterShapes = ComSafeAccessor.TryGetAsNullable(() => interopCustomLayout.DisplayMasterShapes)?.Equals(MsoTriState.msoTrue),
                FollowMasterBackground = ComSafeAccessor.TryGetAsNullable(() => interopCustomLayout.FollowMasterBackground)?.Equals(MsoTriState.msoTrue),
                Height = ComSafeAccessor.TryGetAsNullable<float>(() => interopCustomLayout.Height),
                MatchingName = ComSafeAccessor.TryGet(() => interopCustomLayout.MatchingName),
                Preserved = ComSafeAccessor.TryGetAsNullable(() => interopCustomLayout.Preserved)?.Equals(MsoTriState.msoTrue),
                Width = ComSafeAccessor.TryGetAsNullable<float>(() => interopCustomLayout.Width),
            };

            if (ShouldExtract(customLayoutsOptions, CustomLayoutPropertyFilterType.Background))
            {
                customLayout.Background = FillFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopCustomLayout.Background));
            }

            if (ShouldExtract(customLayoutsOptions, CustomLayoutPropertyFilterType.HeadersFooters))
            {
                customLayout.HeadersFooters = HeadersFootersExtractor.Extract(ComSafeAccessor.TryGet(() => interopCustomLayout.HeadersFooters));
            }

            // This check comes after background and headers/footers because it returns early;
            // moving it up would drop those two sections whenever shapes are filtered out.
            if (!ShouldExtract(customLayoutsOptions, CustomLayoutPropertyFilterType.Shapes))
            {
                return customLayout;
            }

            var shapes = ComSafeAccessor.TryGet(() => interopCustomLayout.Shapes);
            var shapeCount = ComSafeAccessor.TryGet(() => shapes?.Count);

            // When shapes is missing, or its count is null or zero, Shapes stays null, since null
            // > 0 is false; a collection whose items are all filtered out still yields an empty
            // list.
            if (shapes != null && shapeCount > 0)
            {
                customLayout.Shapes = new List<Shape>();

                foreach (var shape in LayoutShapesFilterer.Filter(shapes, layoutName ?? string.Empty, customLayoutsOptions?.Shapes))
                {
                    customLayout.Shapes.Add(ShapeExtractor.Extract(shape, interopMaster, propertiesFilter: customLayoutsOptions?.Shapes));
                }
            }

            return customLayout;
        }

        private static bool ShouldExtract(CustomLayoutsFilterOptions filter, CustomLayoutPropertyFilterType property)
        {
            return filter is null || filter.ShouldExtract(property);
        }
    }
}
