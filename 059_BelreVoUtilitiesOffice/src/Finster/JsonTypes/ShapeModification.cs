using System.Collections.Generic;
using BelreVo.Utilities.Office.Finster.Interfaces;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A shape to change. Each property that names an operation (Table, GeometricType, ImageBase64, ParagraphOps, TextReplacements) runs that operation when it is set.
    /// </summary>
    internal class ShapeModification : IFinsterOperationContainer
    {
        public ActionType Action { get; set; }

        public string Id { get; set; }

        /// <summary>
        /// The id under which a duplicate of this shape is known to later operations.
        /// </summary>
        public string DuplicatedShapeId { get; set; }

        public float? Left { get; set; }
        public float? Top { get; set; }
        public float? Width { get; set; }
        public float? Height { get; set; }

        public string Text { get; set; }
        public string FontFamily { get; set; }
        public float? FontSize { get; set; }
        public string TextColor { get; set; }
        public bool? Bold { get; set; }
        public bool? Italic { get; set; }
        public bool? AutoSize { get; set; }
        public bool? WordWrap { get; set; }
        public ShapeVerticalAlignment? TextVerticalAlignment { get; set; }

        public string FillColor { get; set; }
        public string LineColor { get; set; }
        public float? LineWidth { get; set; }

        public Dictionary<string, string> Tags { get; set; }

        public TableData Table { get; set; }
        public GeometricShapeType? GeometricType { get; set; }
        public string ImageBase64 { get; set; }
        public List<ParagraphOp> ParagraphOps { get; set; }
        public List<TextReplacement> TextReplacements { get; set; }
    }
}
