// Stands in for Office (Word): an object in the text layer.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("D38CDA61-5B44-4E82-B75A-336F1ACA0991")]
    public interface InlineShape
    {
        WdInlineShapeType Type { get; }
        string AlternativeText { get; set; }
        OLEFormat OLEFormat { get; }
        Range Range { get; }

        /// <summary>The picture's border; the stand-in's pictures have none.</summary>
        LineFormat Line { get; }

        /// <summary>The picture's size in points: at first, the file's image at its resolution.</summary>
        float Width { get; set; }
        float Height { get; set; }

        /// <summary>Takes the picture out of the text.</summary>
        void Delete();
    }

    /// <summary>A picture, or an embedded object, in a document's text.</summary>
    public class InlineShapeClass : InlineShape
    {
        private readonly DocumentClass _document;

        internal InlineShapeClass(DocumentClass document, int position, string fileName)
        {
            _document = document;
            Position = position;
            AlternativeText = System.IO.Path.GetFileName(fileName);
            using (var image = System.Drawing.Image.FromFile(fileName))
            {
                Width = image.Width * 72f / image.HorizontalResolution;
                Height = image.Height * 72f / image.VerticalResolution;
            }
        }

        /// <summary>A picture of the size in points (a pasted one), named by its alternative text.</summary>
        internal InlineShapeClass(DocumentClass document, int position, float width, float height, string alternativeText)
        {
            _document = document;
            Position = position;
            AlternativeText = alternativeText;
            Width = width;
            Height = height;
        }

        public float Width { get; set; }
        public float Height { get; set; }

        public void Delete() => _document.Pictures.Remove(this);

        internal int Position { get; }

        public WdInlineShapeType Type => OLEObject != null ? WdInlineShapeType.wdInlineShapeEmbeddedOLEObject : WdInlineShapeType.wdInlineShapePicture;
        public string AlternativeText { get; set; }
        public OLEFormat OLEFormat => OLEObject ?? throw new COMException("This shape is a picture, no OLE object.");

        /// <summary>What an embedded object keeps (InlineShapes.AddOLEObject).</summary>
        internal OLEFormatClass OLEObject { get; set; }
        public Range Range
        {
            get
            {
                object start = Position, end = Position + 1;
                return _document.Range(ref start, ref end);
            }
        }

        public LineFormat Line => throw new COMException("This picture has no border to format.");
    }
}
