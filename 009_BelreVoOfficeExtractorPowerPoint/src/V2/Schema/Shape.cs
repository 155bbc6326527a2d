/*
 * A shape tree node: geometry, type, text, table, chart, effects and tags, with links down and up.
 * Shapes holds child shapes while ParentShape, ParentSlide, ParentMaster and ParentCustomLayout
 * point back to owners, so the object graph can loop and a serializer or deep copy must handle
 * references or recurse without end.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using System.Collections.Generic;
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class Shape
    {
        public int? Id { get; set; }
        public string Name { get; set; }
        public bool? Locked { get; set; }
        public float? Left { get; set; }
        public float? Top { get; set; }
        public float? Width { get; set; }
        public float? Height { get; set; }
        public float? Rotation { get; set; }
        public bool? Visible { get; set; }
        /// <summary>
        /// Type and AutoShapeType take their enums from Core.Schema.Enums through the wapp alias.
        /// </summary>
        public wapp.Enums.ShapeType? Type { get; set; }
        public int? ZOrderPosition { get; set; }
        public TextFrame TextFrame { get; set; }
        public wapp.Enums.AutoShapeType? AutoShapeType { get; set; }
        public string AlternativeText { get; set; }
        /// <summary>
        /// HasTextFrame, HasTable and HasChart are stored apart from TextFrame, Table and Chart;
        /// nothing keeps a flag and its object in step, so check the object for null.
        /// </summary>
        public bool? HasTextFrame { get; set; }
        public bool? HasTable { get; set; }
        public Table Table { get; set; }
        public bool? HasChart { get; set; }
        public bool? HorizontalFlip { get; set; }
        public bool? VerticalFlip { get; set; }
        public bool? LockAspectRatio { get; set; }
        public PlaceholderFormat PlaceholderFormat { get; set; }
        public IList<Shape> Shapes { get; set; }
        public Shape ParentShape { get; set; }
        public Slide ParentSlide { get; set; }
        public Master ParentMaster { get; set; }
        public CustomLayout ParentCustomLayout { get; set; }
        public FillFormat Fill { get; set; }
        public LineFormat Border { get; set; }
        public IList<Tag> Tags { get; set; }
        public GlowFormat Glow { get; set; }
        public ReflectionFormat Reflection { get; set; }
        public ShadowFormat Shadow { get; set; }
        public SoftEdgeFormat SoftEdge { get; set; }
        public Callout Callout { get; set; }
        public TextEffectFormat TextEffect { get; set; }
        public PictureFormat PictureFormat { get; set; }
        public Chart Chart { get; set; }
        public ConnectorFormat ConnectorFormat { get; set; }
    }
}
