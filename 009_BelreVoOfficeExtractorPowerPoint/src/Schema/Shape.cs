namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Shape
    /// </summary>
    public partial class Shape {

        /// <summary>
        /// Id
        /// </summary>
        public Int32? Id { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
        /// <summary>
        /// Locked
        /// </summary>
        public Boolean? Locked { get; set; }
        /// <summary>
        /// Left
        /// </summary>
        public Single? Left { get; set; }
        /// <summary>
        /// Top
        /// </summary>
        public Single? Top { get; set; }
        /// <summary>
        /// Width
        /// </summary>
        public Single? Width { get; set; }
        /// <summary>
        /// Height
        /// </summary>
        public Single? Height { get; set; }
        /// <summary>
        /// Rotation
        /// </summary>
        public Single? Rotation { get; set; }
        /// <summary>
        /// Visible
        /// </summary>
        public Boolean? Visible { get; set; }
        /// <summary>
        /// Type
        /// </summary>
        public ShapeType? Type { get; set; }
        /// <summary>
        /// ZOrderPosition
        /// </summary>
        public Int32? ZOrderPosition { get; set; }
        /// <summary>
        /// TextFrame
        /// </summary>
        public TextFrame TextFrame { get; set; }
        /// <summary>
        /// AutoShapeType
        /// </summary>
        public AutoShapeType? AutoShapeType { get; set; }
        /// <summary>
        /// AlternativeText
        /// </summary>
        public String AlternativeText { get; set; }
        /// <summary>
        /// HasTextFrame
        /// </summary>
        public Boolean? HasTextFrame { get; set; }
        /// <summary>
        /// HasTable
        /// </summary>
        public Boolean? HasTable { get; set; }
        /// <summary>
        /// Table
        /// </summary>
        public Table Table { get; set; }
        /// <summary>
        /// HasChart
        /// </summary>
        public Boolean? HasChart { get; set; }
        /// <summary>
        /// HorizontalFlip
        /// </summary>
        public Boolean? HorizontalFlip { get; set; }
        /// <summary>
        /// VerticalFlip
        /// </summary>
        public Boolean? VerticalFlip { get; set; }
        /// <summary>
        /// LockAspectRatio
        /// </summary>
        public Boolean? LockAspectRatio { get; set; }
        /// <summary>
        /// PlaceholderFormat
        /// </summary>
        public PlaceholderFormat PlaceholderFormat { get; set; }
        /// <summary>
        /// Shapes
        /// </summary>
        public IList<Shape> Shapes { get; set; }
        /// <summary>
        /// Fill
        /// </summary>
        public FillFormat Fill { get; set; }
        /// <summary>
        /// Border
        /// </summary>
        public LineFormat Border { get; set; }
        /// <summary>
        /// Tags
        /// </summary>
        public IDictionary<String, String> Tags { get; set; }
        /// <summary>
        /// Glow
        /// </summary>
        public GlowFormat Glow { get; set; }
        /// <summary>
        /// Reflection
        /// </summary>
        public ReflectionFormat Reflection { get; set; }
        /// <summary>
        /// Shadow
        /// </summary>
        public ShadowFormat Shadow { get; set; }
        /// <summary>
        /// SoftEdge
        /// </summary>
        public SoftEdgeFormat SoftEdge { get; set; }
        /// <summary>
        /// Callout
        /// </summary>
        public Callout Callout { get; set; }
        /// <summary>
        /// TextEffectFormat
        /// </summary>
        public TextEffectFormat TextEffectFormat { get; set; }
        /// <summary>
        /// PictureFormat
        /// </summary>
        public PictureFormat PictureFormat { get; set; }
        /// <summary>
        /// Chart
        /// </summary>
        public Chart Chart { get; set; }
        /// <summary>
        /// ConnectorFormat
        /// </summary>
        public ConnectorFormat ConnectorFormat { get; set; }
    }
}
