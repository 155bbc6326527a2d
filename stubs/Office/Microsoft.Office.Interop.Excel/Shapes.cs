// Stands in for Office (Excel): a sheet's drawing objects, and the class behind it.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("2A4F4D22-2D8D-46AD-B53A-571D940662EF")]
    public interface Shapes : System.Collections.IEnumerable
    {
        int Count { get; }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Shape this[object Index] { get; }

        Shape Item(object Index);

        /// <summary>A picture of the image file at Left and Top (points), on the cell there; -1 for Width or Height
        /// takes the image's. The stand-in keeps the picture's size, not its pixels.</summary>
        Shape AddPicture(string Filename, Microsoft.Office.Core.MsoTriState LinkToFile, Microsoft.Office.Core.MsoTriState SaveWithDocument,
            float Left, float Top, float Width = -1, float Height = -1);
    }

    public class ShapesClass : Shapes
    {
        private readonly WorksheetClass _sheet;
        private List<ShapeClass> _shapes => _sheet.ShapeList;

        internal ShapesClass(WorksheetClass sheet)
        {
            _sheet = sheet;
        }

        public Shape AddPicture(string Filename, Microsoft.Office.Core.MsoTriState LinkToFile, Microsoft.Office.Core.MsoTriState SaveWithDocument,
            float Left, float Top, float Width = -1, float Height = -1)
        {
            if (!System.IO.File.Exists(Filename))
                throw A1.Error("Unable to get the Insert property: the picture file " + Filename + " can't be found.");
            float width = Width, height = Height;
            if (width < 0 || height < 0)
            {
                using (var image = System.Drawing.Image.FromFile(Filename))
                {
                    width = width < 0 ? image.Width * 72f / 96 : width;
                    height = height < 0 ? image.Height * 72f / 96 : height;
                }
            }
            return Place(Microsoft.Office.Core.MsoShapeType.msoPicture, "Picture", Left, Top, width, height);
        }

        /// <summary>A new shape of the type ("Name n") at Left and Top, on the cell there.</summary>
        internal ShapeClass Place(Microsoft.Office.Core.MsoShapeType type, string name, float Left, float Top, float width, float height)
        {
            int row = 1, column = 1;
            while (row < A1.MaxRows && (double)new RangeClass(_sheet, row + 1, 1, row + 1, 1).Top <= Top)
                row++;
            while (column < A1.MaxColumns && (double)new RangeClass(_sheet, 1, column + 1, 1, column + 1).Left <= Left)
                column++;
            var shape = new ShapeClass(++_sheet.ShapesMade, name + " " + _sheet.ShapesMade, type,
                                       new RangeClass(_sheet, row, column, row, column), width, height) { Top = Top, Left = Left };
            _shapes.Add(shape);
            return shape;
        }

        public int Count => _shapes.Count;

        /// <summary>A shape by its 1-based position or its name.</summary>
        public Shape Item(object Index) => this[Index];

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Shape this[object Index]
        {
            get
            {
                object index = A1.Given(Index);
                ShapeClass shape = index is string name
                    ? _shapes.Find(s => s.Name == name)
                    : A1.ToInt(index, 0) is int position && position >= 1 && position <= _shapes.Count ? _shapes[position - 1] : null;
                return shape ?? throw A1.Error("The item with the specified name wasn't found.");
            }
        }

        public System.Collections.IEnumerator GetEnumerator() => _shapes.ToArray().GetEnumerator();
    }
}
