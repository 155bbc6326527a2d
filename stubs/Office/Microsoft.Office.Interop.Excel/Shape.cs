// Stands in for Office (Excel): a drawing object on a sheet, and the class behind it. The stand-in
// draws none: a shape keeps its kind, the cell it stands on and its size.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("A3E6816B-B36F-4FED-ADEA-DC2883DD607B")]
    public interface Shape
    {
        int ID { get; }
        int ZOrderPosition { get; }
        string Name { get; set; }
        Microsoft.Office.Core.MsoShapeType Type { get; }

        /// <summary>The shapes of a group.</summary>
        dynamic GroupItems { get; }

        /// <summary>The cell under the shape's top left corner.</summary>
        Range TopLeftCell { get; }

        float Width { get; set; }
        float Height { get; set; }
    }

    public class ShapeClass : Shape
    {
        internal ShapeClass(int id, string name, Microsoft.Office.Core.MsoShapeType type, RangeClass at, float width, float height)
        {
            ID = id;
            Name = name;
            Type = type;
            _at = at;
            Width = width;
            Height = height;
        }

        private readonly RangeClass _at;

        public int ID { get; }
        public int ZOrderPosition => ID;
        public string Name { get; set; }
        public Microsoft.Office.Core.MsoShapeType Type { get; }
        public dynamic GroupItems => throw A1.Error("This member can only be accessed for a group.");
        public Range TopLeftCell => new RangeClass(_at.Sheet, _at.Row1, _at.Column1, _at.Row1, _at.Column1);
        public float Width { get; set; }
        public float Height { get; set; }
    }
}
