/*
 * Maps a PowerPoint interop Shape onto the V2 schema Shape, paired with ShapesQuery by the class
 * attribute. Each static member takes the COM Shape and returns one of three things: a scalar
 * value, a sequence (tags or child shapes), or a related COM object that the named definition
 * class reads next. The four context properties hold no logic; their attributes only name the
 * slide, master, custom layout or enclosing shape definitions a shape can belong to. The Shapes
 * collection lists the first three of these in PassContext and hands the shape itself on as
 * parentShape, so members of a group reach ShapeDefinition again with their enclosing shape known.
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
    [InteropDefinition(typeof(BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Shape), typeof(ShapesQuery))]
    public static class ShapeDefinition
    {
        // --- Context ---
        [InteropContext(ReferenceType = typeof(SlideDefinition))]
        public static object ParentSlide { get; }

        [InteropContext(ReferenceType = typeof(MasterDefinition))]
        public static object ParentMaster { get; }

        [InteropContext(ReferenceType = typeof(CustomLayoutDefinition))]
        public static object ParentCustomLayout { get; }

        /// <summary>
        /// Refers back to ShapeDefinition itself, matching the parentShape value that the Shapes
        /// collection below passes to the shapes inside a group.
        /// </summary>
        [InteropContext(ReferenceType = typeof(ShapeDefinition))]
        public static object ParentShape { get; }

        // --- Tags ---
        [InteropCollection(typeof(TagDefinition))]
        public static IEnumerable<TagEntry> Tags(Shape s)
        {
            // Reading the Tags collection or its Count goes through the COM object and can fail;
            // either failed read ends the sequence with no tags.
            if (!SafeAccessor.TryGet(() => s.Tags, out var tags)) yield break;
            if (!SafeAccessor.TryGet(() => tags.Count, out var count)) yield break;

            // COM collections are 1-based, so the loop runs from 1 through Count inclusive; a
            // Count of 0 yields nothing.
            for (var i = 1; i <= count; i++)
            {
                // A C# for-loop variable is shared across iterations, so each lambda captures this
                // per-iteration copy instead of i.
                var idx = i;
                // A tag whose name cannot be read is skipped, while a failed value read does not
                // drop the entry.
                if (SafeAccessor.TryGet(() => tags.Name(idx), out string tagName))
                {
                    SafeAccessor.TryGet(() => tags.Value(idx), out string tagValue);
                    // Names are upper-cased with the invariant culture, so a tag named "owner" is
                    // yielded as "OWNER" on any machine culture.
                    yield return new TagEntry(tagName.ToUpperInvariant(), tagValue);
                }
            }
        }

        // --- Shape Properties ---
        public static int? Id(Shape s) => s.Id;
        public static string Name(Shape s) => s.Name;
        public static float? Height(Shape s) => s.Height;
        public static float? Width(Shape s) => s.Width;
        public static float? Top(Shape s) => s.Top;
        public static float? Left(Shape s) => s.Left;
        public static float? Rotation(Shape s) => s.Rotation;
        public static int? ZOrderPosition(Shape s) => s.ZOrderPosition;
        public static string AlternativeText(Shape s) => s.AlternativeText;
        /// <summary>
        /// These tri-state flags map only msoTrue to true; every other value, msoFalse and
        /// msoTriStateMixed included, becomes false, so the bool? result is never null here.
        /// </summary>
        public static bool? Visible(Shape s) => s.Visible == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? HasTextFrame(Shape s) => s.HasTextFrame == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? HasTable(Shape s) => s.HasTable == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? HasChart(Shape s) => s.HasChart == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? HorizontalFlip(Shape s) => s.HorizontalFlip == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? VerticalFlip(Shape s) => s.VerticalFlip == Microsoft.Office.Core.MsoTriState.msoTrue;
        public static bool? LockAspectRatio(Shape s)
            => s.LockAspectRatio == Microsoft.Office.Core.MsoTriState.msoTrue;

        /// <summary>
        /// Unlike the direct property reads above, Locked is looked up by name through reflection,
        /// and an unreadable property gives null instead of false.
        /// </summary>
        public static bool? Locked(Shape s)
        {
            if (!SafeReflectionAccessor.TryGetPropertyValue(s, "Locked", out Microsoft.Office.Core.MsoTriState raw))
                return null;

            return raw == Microsoft.Office.Core.MsoTriState.msoTrue;
        }

        // --- Enums ---
        public static ShapeType? Type(Shape s) => ShapeEnumConverter.ConvertShapeType(s.Type);

        /// <summary>
        /// The interop enum is translated by ShapeEnumConverter into the schema's AutoShapeType
        /// rather than passed through as is.
        /// </summary>
        public static AutoShapeType? AutoShapeType(Shape s) => ShapeEnumConverter.ConvertAutoShapeType(s.AutoShapeType);

        // --- Nested Collections ---
        [InteropCollection(
            typeof(ShapeDefinition),
            PassSelf = "parentShape",
            PassContext = new[] { "ParentSlide", "ParentMaster", "ParentCustomLayout" }
        )]
        public static IEnumerable<Shape> Shapes(Shape s)
        {
            // GroupItems is read through TryGet; when it cannot be read the shape yields no
            // children.
            if (!SafeAccessor.TryGet(() => s.GroupItems, out GroupShapes groupItems))
                yield break;

            // Null entries from the COM enumeration are skipped, so consumers never receive a null
            // Shape.
            foreach (Shape innerShape in groupItems)
                if (innerShape != null) yield return innerShape;
        }

        // --- Navigations ---
        [InteropNavigation(typeof(TableDefinition), PassSelf = "parentShape")]
        public static Microsoft.Office.Interop.PowerPoint.Table Table(Shape s) => s.Table;

        /// <summary>
        /// Returns TextFrame2, not the Shape's TextFrame property, under the name TextFrame, and
        /// passes this shape on as parentShape.
        /// </summary>
        [InteropNavigation(typeof(TextFrameDefinition), PassSelf = "parentShape")]
        public static Microsoft.Office.Interop.PowerPoint.TextFrame2 TextFrame(Shape s) => s.TextFrame2;

        [InteropNavigation(typeof(FillFormatDefinition))]
        public static FillFormat Fill(Shape s) => s.Fill;

        /// <summary>
        /// The schema's Border is the interop Shape's Line format.
        /// </summary>
        [InteropNavigation(typeof(LineFormatDefinition))]
        public static LineFormat Border(Shape s) => s.Line;

        [InteropNavigation(typeof(ShadowFormatDefinition))]
        public static ShadowFormat Shadow(Shape s) => s.Shadow;

        [InteropNavigation(typeof(GlowFormatDefinition))]
        public static Microsoft.Office.Core.GlowFormat Glow(Shape s) => s.Glow;

        [InteropNavigation(typeof(ReflectionFormatDefinition))]
        public static Microsoft.Office.Core.ReflectionFormat Reflection(Shape s) => s.Reflection;

        [InteropNavigation(typeof(SoftEdgeFormatDefinition))]
        public static Microsoft.Office.Core.SoftEdgeFormat SoftEdge(Shape s) => s.SoftEdge;

        [InteropNavigation(typeof(PlaceholderFormatDefinition))]
        public static PlaceholderFormat PlaceholderFormat(Shape s) => s.PlaceholderFormat;

        [InteropNavigation(typeof(ConnectorFormatDefinition))]
        public static ConnectorFormat ConnectorFormat(Shape s) => s.ConnectorFormat;

        /// <summary>
        /// Like Table and TextFrame, Chart passes the owning shape on as parentShape.
        /// </summary>
        [InteropNavigation(typeof(ChartDefinition), PassSelf = "parentShape")]
        public static Microsoft.Office.Interop.PowerPoint.Chart Chart(Shape s) => s.Chart;

        [InteropNavigation(typeof(CalloutDefinition))]
        public static CalloutFormat Callout(Shape s) => s.Callout;

        [InteropNavigation(typeof(TextEffectFormatDefinition))]
        public static TextEffectFormat TextEffect(Shape s) => s.TextEffect;

        [InteropNavigation(typeof(PictureFormatDefinition))]
        public static PictureFormat PictureFormat(Shape s) => s.PictureFormat;
    }
}
