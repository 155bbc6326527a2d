/*
 * Converts one PowerPoint interop shape into the schema Shape type; the Shape alias names the
 * schema type, so the interop type is written fully qualified here. Extract reads each property
 * through ComSafeAccessor into nullable fields. It then adds optional sections, such as text
 * frame, table, chart, fill and border, only when ShouldExtract approves them against the caller's
 * ShapeSectionFilterOptions. Group shapes call back into Extract for each child with the same
 * slide master, slide id and filter. The isTableShape flag leaves many shape-level fields and
 * sections null.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using CallOutFormat = Microsoft.Office.Interop.PowerPoint.CalloutFormat;
using ConnectorFormat = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.ConnectorFormat;
using Shape = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Shape;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class ShapeExtractor
    {
        /// <summary>
        /// slideId goes to the connector extractor and, together with the group's own id, to the
        /// filter's child-id lookup. propertiesFilter is passed whole to group children, and only
        /// its TextFrame and TableFilter parts go to the text and table extractors.
        /// </summary>
        public static Shape Extract(Microsoft.Office.Interop.PowerPoint.Shape interopShape, Master slideMaster,
            string? slideId = null, ShapeSectionFilterOptions? propertiesFilter = null, bool isTableShape = false)
        {
            // For table shapes the type is never read and stays null. Every later comparison of
            // shapeType (callout, text effect, picture, placeholder, group) is then false, so
            // those sections are skipped even where they do not test isTableShape themselves.
            var shapeType = !isTableShape ? ComSafeAccessor.TryGetAsNullable(() => interopShape.Type) : (MsoShapeType?) null;
            // Tri-state flags become bool? through ?.Equals(msoTrue): an unread value stays null,
            // msoTrue gives true, and any other state, such as msoFalse, gives false. The
            // formatting entries parse as isTableShape ? null : (filter ? extract : null), so
            // table shapes get none of them. ConnectorFormat needs both the Connector flag at
            // msoTrue and the filter's approval. Locked gets a value only when TryGetPropertyValue
            // succeeds; otherwise it is null.
            var shape = new Shape
            {
                Id = !isTableShape ? ComSafeAccessor.TryGetAsNullable(() => interopShape.Id) : null,
                Name = isTableShape ? null : ComSafeAccessor.TryGet(() => interopShape.Name),
                Locked = interopShape.TryGetPropertyValue(nameof(Microsoft.Office.Interop.PowerPoint.Shape.Locked), out MsoTriState locked)
                    ? locked == MsoTriState.msoTrue
                    : null,
                Left = ComSafeAccessor.TryGetAsNullable(() => interopShape.Left),
                Top = ComSafeAccessor.TryGetAsNullable(() => interopShape.Top),
                Width = ComSafeAccessor.TryGetAsNullable(() => interopShape.Width),
                Height = ComSafeAccessor.TryGetAsNullable(() => interopShape.Height),
                Rotation = !isTableShape ? ComSafeAccessor.TryGetAsNullable(() => interopShape.Rotation) : null,
                Visible = !isTableShape
                    ? (ComSafeAccessor.TryGetAsNullable(() => interopShape.Visible)?.Equals(MsoTriState.msoTrue))
                    : null,
                Type = shapeType.ConvertIfHasValue(ShapeEnumConverter.ConvertShapeType),
                ZOrderPosition = !isTableShape ? ComSafeAccessor.TryGetAsNullable(() => interopShape.ZOrderPosition) : null,
                AutoShapeType =
                    !isTableShape
                        ? ComSafeAccessor
                            .TryGetAsNullable(() => interopShape.AutoShapeType)
                            .ConvertIfHasValue(ShapeEnumConverter.ConvertAutoShapeType)
                        : null,
                AlternativeText = isTableShape ? null : ComSafeAccessor.TryGet(() => interopShape.AlternativeText),
                HasTextFrame = ComSafeAccessor.TryGetAsNullable(() => interopShape.HasTextFrame)
                    ?.Equals(MsoTriState.msoTrue),
                HasTable = ComSafeAccessor.TryGetAsNullable(() => interopShape.HasTable)?.Equals(MsoTriState.msoTrue),
                HasChart = !isTableShape
                    ? ComSafeAccessor.TryGetAsNullable(() => interopShape.HasChart)?.Equals(MsoTriState.msoTrue)
                    : null,
                LockAspectRatio = !isTableShape
                    ? ComSafeAccessor.TryGetAsNullable(() => interopShape.LockAspectRatio)?.Equals(MsoTriState.msoTrue)
                    : null,
                HorizontalFlip = !isTableShape
                    ? ComSafeAccessor.TryGetAsNullable(() => interopShape.HorizontalFlip)?.Equals(MsoTriState.msoTrue)
                    : null,
                VerticalFlip = !isTableShape
                    ? ComSafeAccessor.TryGetAsNullable(() => interopShape.VerticalFlip)?.Equals(MsoTriState.msoTrue)
                    : null,
                // Formatting
                Glow = isTableShape ? null : ShouldExtract(propertiesFilter, ShapePropertyFilterType.Glow)
                    ? GlowFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.Glow))
                    : null,
                Reflection = isTableShape ? null : ShouldExtract(propertiesFilter, ShapePropertyFilterType.Reflection)
                    ? ReflectionExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.Reflection))
                    : null,
                Shadow = isTableShape ? null : ShouldExtract(propertiesFilter, ShapePropertyFilterType.Shadow)
                    ? ShadowExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.Shadow))
                    : null,
                SoftEdge = isTableShape ? null : ShouldExtract(propertiesFilter, ShapePropertyFilterType.SoftEdge)
                    ? SoftEdgeExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.SoftEdge))
                    : null,
                // Shape types
                Callout = ShouldExtract(propertiesFilter, ShapePropertyFilterType.Callout) &&
                          shapeType == MsoShapeType.msoCallout
                    ? CalloutExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.Callout))
                    : null,
                TextEffectFormat = ShouldExtract(propertiesFilter, ShapePropertyFilterType.TextEffectFormat) &&
                                   shapeType == MsoShapeType.msoTextEffect
                    ? TextEffectExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.TextEffect))
                    : null,
                PictureFormat = ShouldExtract(propertiesFilter, ShapePropertyFilterType.PictureFormat) &&
                                shapeType == MsoShapeType.msoPicture
                    ? PictureFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.PictureFormat))
                    : null,
                ConnectorFormat = !isTableShape
                                  && ComSafeAccessor.TryGetAsNullable(() => interopShape.Connector) ==
                                  MsoTriState.msoTrue
                                  && ShouldExtract(
                                      propertiesFilter, ShapePropertyFilterType.ConnectorFormat)
                    ? ConnectorFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopShape.ConnectorFormat),
                        slideId)
                    : null,
                Tags = isTableShape ? null : ShouldExtract(propertiesFilter, ShapePropertyFilterType.Tags)
                    ? TagsExtractor.ExtractTags(ComSafeAccessor.TryGet(() => interopShape.Tags))
                    : null,
            };

            // Placeholder details are read only for placeholder shapes; if PlaceholderFormat comes
            // back null, shape.PlaceholderFormat stays unset.
            if (shapeType == MsoShapeType.msoPlaceholder && ShouldExtract(propertiesFilter,
                    ShapePropertyFilterType.PlaceholderFormat))
            {
                var placeholderFormat = ComSafeAccessor.TryGet(() => interopShape.PlaceholderFormat);
                if (placeholderFormat != null)
                {
                    shape.PlaceholderFormat = new Core.Schema.PlaceholderFormat
                    {
                        Type = ComSafeAccessor
                            .TryGetAsNullable(() => placeholderFormat.Type)
                            .ConvertIfHasValue(ShapeEnumConverter.ConvertPlaceholderType),
                        Name = ComSafeAccessor.TryGet(() => placeholderFormat.Name),
                        ContainedType = ComSafeAccessor
                            .TryGetAsNullable(() => placeholderFormat.ContainedType)
                            .ConvertIfHasValue(ShapeEnumConverter.ConvertShapeType)
                    };
                }
            }

            // HasTextFrame is bool?, so == true skips both false and unknown. The text frame
            // extractor receives the interop shape itself, the slide master and only the TextFrame
            // part of the filter.
            if (shape.HasTextFrame == true && ShouldExtract(propertiesFilter, ShapePropertyFilterType.TextFrame))
            {
                shape.TextFrame = TextFrameExtractor.Extract(interopShape, slideMaster, propertiesFilter?.TextFrame);
            }

            // HasTable is read even for table shapes, so this branch is not gated on isTableShape.
            // The table extractor gets just the TableFilter sub-filter.
            if (shape.HasTable == true && ShouldExtract(propertiesFilter, ShapePropertyFilterType.Table))
            {
                var table = ComSafeAccessor.TryGet(() => interopShape.Table);
                shape.Table = TableExtractor.Extract(table, slideMaster, propertiesFilter?.TableFilter);
            }

            // HasChart is left null for table shapes, so charts are extracted only for ordinary
            // shapes.
            if (shape.HasChart == true && ShouldExtract(propertiesFilter, ShapePropertyFilterType.Chart))
            {
                var chart = ComSafeAccessor.TryGet(() => interopShape.Chart);
                shape.Chart = ChartExtractor.Extract(chart);
            }

            if (shapeType == MsoShapeType.msoGroup)
            {
                // The list is created before GroupItems is looked up. A group whose items cannot
                // be read, or number zero, therefore still ends with an empty Shapes list rather
                // than null.
                shape.Shapes = new List<Shape>();
                var groups = ComSafeAccessor.TryGet(() => interopShape.GroupItems);
                if (groups is { } gs)
                {
                    var groupCount = ComSafeAccessor.TryGetAsNullable(() => gs.Count);
                    // groupCount is int?, so a null count compares false against 0 and skips the
                    // loop.
                    if (groupCount > 0)
                    {
                        // The child id list comes from the filter, keyed by slide id and by this
                        // group's id as a string (null when the id was not read). With no filter,
                        // collectionFilter is null.
                        var collectionFilter = propertiesFilter?.GetChildShapeIds(slideId,
                            shape.Id.HasValue
                                ? shape.Id.Value.ToString()
                                : null);
                        foreach (Microsoft.Office.Interop.PowerPoint.Shape interopShapeGroupItem in gs)
                        {
                            var groupShapeId = ComSafeAccessor.TryGetAsNullable(()
                                => interopShapeGroupItem.Id);
                            var groupShapeIdString = groupShapeId.HasValue ? groupShapeId.Value.ToString() : null;
                            // A child is kept when its id is unknown, when there is no id list, or
                            // when the list contains it. Example: with the list {"5","7"},
                            // children 5 and 7 are kept, child 6 is dropped, and a child whose Id
                            // cannot be read is kept.
                            if (groupShapeIdString == null || collectionFilter == null ||
                                collectionFilter.Contains(groupShapeIdString))
                            {
                                // The recursive call omits isTableShape, so children are processed
                                // as ordinary shapes with the same filter, and nested groups
                                // recurse further.
                                shape.Shapes.Add(
                                    Extract(
                                        interopShapeGroupItem,
                                        slideMaster,
                                        slideId,
                                        propertiesFilter));
                            }
                        }
                    }
                }
            }

            // Fill is extracted for table shapes too, while Border below is skipped for them.
            if (ShouldExtract(propertiesFilter, ShapePropertyFilterType.Fill))
                shape.Fill = FillFormatExtractor.Extract(interopShape);

            if (!isTableShape && ShouldExtract(propertiesFilter, ShapePropertyFilterType.Border))
                shape.Border = LineFormatExtractor.Extract(interopShape);

            return shape;
        }

        private static bool ShouldExtract(ShapeSectionFilterOptions? propertiesFilter,
            ShapePropertyFilterType property)
        {
            // With no filter object, every section counts as wanted; otherwise the filter's own
            // ShouldExtract decides, and a null result from it also counts as true.
            return propertiesFilter?.ShouldExtract(property) ?? true;
        }
    }
}
