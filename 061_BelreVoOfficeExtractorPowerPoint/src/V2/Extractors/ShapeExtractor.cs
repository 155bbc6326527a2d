/*
 * Builds an output Shape from a cached shape. Each simple property is copied only when the query's
 * flag for it is true, and each nested part goes to its own extractor with the matching sub-query.
 * A shape that fails the compiled Where filter yields null, and ShapesExtractor drops those. The
 * two-argument overload checks for nulls and compiles the filter itself. The three-argument
 * overload takes an already compiled filter so that a whole list of shapes can share one.
 */
using System;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ShapeExtractor
    {
        /// <summary>
        /// Entry point for a single shape, such as a parent shape. It returns null when either
        /// argument is null, which is how an unrequested or absent nested shape ends the recursion.
        /// </summary>
        public static Shape ExtractShape(ICachedShape cached, ShapesQuery query)
        {
            if (cached == null || query == null)
                return null;

            // The filter is compiled again on every call; ShapesExtractor avoids this for lists by
            // compiling once and calling the overload below.
            return ExtractShape(cached, query, CompiledShapeWhere.From(query.Where));
        }

        /// <summary>
        /// Expects non-null cached and shapesQuery, since properties of both are read without
        /// checks; a null compiledWhere lets every shape through.
        /// </summary>
        public static Shape ExtractShape(
            ICachedShape cached,
            ShapesQuery shapesQuery,
            CompiledShapeWhere compiledWhere)
        {
            // Filtering happens before any property is read, so a rejected shape costs only the
            // Matches call.
            if (compiledWhere != null && !compiledWhere.Matches(cached))
                return null;

            // Flags are bool? and compared with == true, so false and null both leave the field
            // null; for example, a query with Height = null gives Height = null on the output even
            // when the cached height is 120. Nested parts are always passed on, and each
            // sub-extractor decides from its own sub-query whether to return anything. ParentShape
            // re-enters the null-checking overload, and Shapes goes through ShapesExtractor with
            // the child query's own filter.
            var shape = new Shape
            {
                Id = shapesQuery.Id == true ? cached.Id : (int?)null,
                Name = shapesQuery.Name == true ? cached.Name : null,
                Height = shapesQuery.Height == true ? cached.Height : (float?)null,
                Width = shapesQuery.Width == true ? cached.Width : (float?)null,
                Top = shapesQuery.Top == true ? cached.Top : (float?)null,
                Left = shapesQuery.Left == true ? cached.Left : (float?)null,
                Rotation = shapesQuery.Rotation == true ? cached.Rotation : (float?)null,
                ZOrderPosition = shapesQuery.ZOrderPosition == true ? cached.ZOrderPosition : (int?)null,
                AlternativeText = shapesQuery.AlternativeText == true ? cached.AlternativeText : null,
                Visible = shapesQuery.Visible == true ? cached.Visible : (bool?)null,
                HasTextFrame = shapesQuery.HasTextFrame == true ? cached.HasTextFrame : (bool?)null,
                HasTable = shapesQuery.HasTable == true ? cached.HasTable : (bool?)null,
                HasChart = shapesQuery.HasChart == true ? cached.HasChart : (bool?)null,
                HorizontalFlip = shapesQuery.HorizontalFlip == true ? cached.HorizontalFlip : (bool?)null,
                VerticalFlip = shapesQuery.VerticalFlip == true ? cached.VerticalFlip : (bool?)null,
                LockAspectRatio = shapesQuery.LockAspectRatio == true ? cached.LockAspectRatio : (bool?)null,
                Locked = shapesQuery.Locked == true ? cached.Locked : (bool?)null,
                Type = shapesQuery.Type == true ? cached.Type : (Core.Schema.Enums.ShapeType?)null,
                AutoShapeType = shapesQuery.AutoShapeType == true ? cached.AutoShapeType : (Core.Schema.Enums.AutoShapeType?)null,
                Table = TableExtractor.ExtractTable(cached.Table, shapesQuery.Table),
                TextFrame = TextFrameExtractor.ExtractTextFrame(cached.TextFrame, shapesQuery.TextFrame),
                Fill = FillFormatExtractor.ExtractFillFormat(cached.Fill, shapesQuery.Fill),
                Border = LineFormatExtractor.ExtractLineFormat(cached.Border, shapesQuery.Border),
                Shadow = ShadowFormatExtractor.ExtractShadowFormat(cached.Shadow, shapesQuery.Shadow),
                Glow = GlowFormatExtractor.ExtractGlowFormat(cached.Glow, shapesQuery.Glow),
                Reflection = ReflectionFormatExtractor.ExtractReflectionFormat(cached.Reflection, shapesQuery.Reflection),
                SoftEdge = SoftEdgeFormatExtractor.ExtractSoftEdgeFormat(cached.SoftEdge, shapesQuery.SoftEdge),
                PlaceholderFormat = PlaceholderFormatExtractor.ExtractPlaceholderFormat(cached.PlaceholderFormat, shapesQuery.PlaceholderFormat),
                ConnectorFormat = ConnectorFormatExtractor.ExtractConnectorFormat(cached.ConnectorFormat, shapesQuery.ConnectorFormat),
                Chart = ChartExtractor.ExtractChart(cached.Chart, shapesQuery.Chart),
                Tags = TagsExtractor.ExtractTags(cached.Tags, shapesQuery.Tags),
                Shapes = ShapesExtractor.ExtractShapes(cached.Shapes, shapesQuery.Shapes),
                ParentSlide = SlidesExtractor.ExtractSlide(cached.ParentSlide, shapesQuery.ParentSlide),
                ParentMaster = MasterExtractor.ExtractMaster(cached.ParentMaster, shapesQuery.ParentMaster),
                ParentCustomLayout = CustomLayoutsExtractor.ExtractCustomLayout(cached.ParentCustomLayout, shapesQuery.ParentCustomLayout),
                ParentShape = ExtractShape(cached.ParentShape, shapesQuery.ParentShape),
                Callout = CalloutExtractor.ExtractCallout(cached.Callout, shapesQuery.Callout),
                TextEffect = TextEffectFormatExtractor.ExtractTextEffectFormat(cached.TextEffect, shapesQuery.TextEffect),
                PictureFormat = PictureFormatExtractor.ExtractPictureFormat(cached.PictureFormat, shapesQuery.PictureFormat)
            };
            return shape;
        }
    }
}
