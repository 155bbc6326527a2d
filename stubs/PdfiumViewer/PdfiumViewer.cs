// Stand-in for PdfiumViewer (a PDF renderer over the native PDFium engine), which no registry serves
// in a form this program loads: a plain stand-in that lets the source document manager's code run.
// It reads no PDF and draws no page: a document loaded here has no pages.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Windows.Forms;

namespace PdfiumViewer
{
    /// <summary>A page's rotation.</summary>
    public enum PdfRotation
    {
        Rotate0,
        Rotate90,
        Rotate180,
        Rotate270
    }

    /// <summary>How the viewer fits pages.</summary>
    public enum PdfViewerZoomMode
    {
        FitWidth,
        FitHeight,
        FitBest
    }

    /// <summary>A point on a page.</summary>
    public struct PdfPoint
    {
        public PdfPoint(int page, PointF location)
        {
            Page = page;
            Location = location;
        }

        public int Page { get; }

        public PointF Location { get; }

        public bool IsValid => Page >= 0;
    }

    /// <summary>A rectangle on a page.</summary>
    public struct PdfRectangle
    {
        public PdfRectangle(int page, RectangleF bounds)
        {
            Page = page;
            Bounds = bounds;
        }

        public int Page { get; }

        public RectangleF Bounds { get; }

        public bool IsValid => Page >= 0;
    }

    /// <summary>One character of a page's text with its box.</summary>
    public class PdfCharacterInformation
    {
        public PdfCharacterInformation(int page, int offset, char character, double fontSize, RectangleF bounds)
        {
            Page = page;
            Offset = offset;
            Character = character;
            FontSize = fontSize;
            Bounds = bounds;
        }

        public int Page { get; }

        public int Offset { get; }

        public char Character { get; }

        public double FontSize { get; }

        public RectangleF Bounds { get; }
    }

    /// <summary>A run of characters on a page.</summary>
    public struct PdfTextSpan
    {
        public PdfTextSpan(int page, int offset, int length)
        {
            Page = page;
            Offset = offset;
            Length = length;
        }

        public int Page { get; }

        public int Offset { get; }

        public int Length { get; }
    }

    /// <summary>A text found in a document.</summary>
    public class PdfMatch
    {
        public PdfMatch(string text, PdfTextSpan textSpan)
        {
            Text = text;
            TextSpan = textSpan;
        }

        public string Text { get; }

        public PdfTextSpan TextSpan { get; }

        public int Page => TextSpan.Page;
    }

    /// <summary>Something drawn over a page.</summary>
    public interface IPdfMarker
    {
        int Page { get; }

        void Draw(PdfRenderer renderer, Graphics graphics);
    }

    /// <summary>A coloured rectangle drawn over a page.</summary>
    public class PdfMarker : IPdfMarker
    {
        public PdfMarker(int page, RectangleF bounds, Color color, Color borderColor, float borderWidth, PdfRotation rotation)
        {
            Page = page;
            Bounds = bounds;
            Color = color;
            BorderColor = borderColor;
            BorderWidth = borderWidth;
            Rotation = rotation;
        }

        public int Page { get; }

        public RectangleF Bounds { get; }

        public Color Color { get; }

        public Color BorderColor { get; }

        public float BorderWidth { get; }

        public PdfRotation Rotation { get; }

        public virtual void Draw(PdfRenderer renderer, Graphics graphics)
        {
        }
    }

    /// <summary>A loaded PDF document.</summary>
    public interface IPdfDocument : IDisposable
    {
        int PageCount { get; }

        IList<SizeF> PageSizes { get; }

        IList<PdfCharacterInformation> GetCharacterInformation(int page);

        PdfRotation GetRotation(int page);

        void Save(string path);

        PrintDocument CreatePrintDocument();

        PdfMatches Search(string text, bool matchCase, bool wholeWord);
    }

    /// <summary>The texts a search found.</summary>
    public class PdfMatches
    {
        public PdfMatches(IList<PdfMatch> items)
        {
            Items = items;
        }

        public IList<PdfMatch> Items { get; }
    }

    /// <summary>A loaded PDF document; this stand-in reads none and has no pages.</summary>
    public class PdfDocument : IPdfDocument
    {
        private PdfDocument()
        {
        }

        public int PageCount => 0;

        public IList<SizeF> PageSizes { get; } = new List<SizeF>();

        public static PdfDocument Load(IWin32Window owner, string path) => new PdfDocument();

        public static PdfDocument Load(IWin32Window owner, Stream stream) => new PdfDocument();

        public IList<PdfCharacterInformation> GetCharacterInformation(int page) => new List<PdfCharacterInformation>();

        public PdfRotation GetRotation(int page) => PdfRotation.Rotate0;

        public void Save(string path)
        {
            throw new NotSupportedException("The PDF stand-in holds no document to save.");
        }

        public PrintDocument CreatePrintDocument() => new PrintDocument();

        public PdfMatches Search(string text, bool matchCase, bool wholeWord) => new PdfMatches(new List<PdfMatch>());

        public void Dispose()
        {
        }
    }

    /// <summary>A control that scrolls and zooms what it shows.</summary>
    public class PanningZoomingScrollControl : Control
    {
        private double _zoom = 1;

        public double Zoom
        {
            get => _zoom;
            set
            {
                _zoom = value;
                DisplayRectangleChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public event EventHandler DisplayRectangleChanged;

        public void ZoomIn() => Zoom *= 1.2;

        public void ZoomOut() => Zoom /= 1.2;
    }

    /// <summary>The control that shows a document's pages.</summary>
    public class PdfRenderer : PanningZoomingScrollControl
    {
        /// <summary>A point on a page to the control's point (the page's points scaled by the zoom).</summary>
        public Point PointFromPdf(PdfPoint point) =>
            new Point((int)Math.Round(point.Location.X * Zoom), (int)Math.Round(point.Location.Y * Zoom));

        /// <summary>The control's point to a point on the page shown; no page is shown here (page -1).</summary>
        public PdfPoint PointToPdf(Point point) =>
            new PdfPoint(Document == null || Document.PageCount == 0 ? -1 : Page, new PointF((float)(point.X / Zoom), (float)(point.Y / Zoom)));

        public void ScrollIntoView(Rectangle rectangle)
        {
        }

        public void ScrollIntoView(PdfRectangle rectangle)
        {
        }

        public IPdfDocument Document { get; private set; }

        public PdfViewerZoomMode ZoomMode { get; set; }

        public PdfRotation Rotation { get; private set; }

        public ICollection<IPdfMarker> Markers { get; } = new HashSet<IPdfMarker>();

        public int Page { get; set; }

        public void Load(IPdfDocument document)
        {
            Document = document;
        }

        public void RotateLeft() => Rotation = (PdfRotation)(((int)Rotation + 3) % 4);

        public void RotateRight() => Rotation = (PdfRotation)(((int)Rotation + 1) % 4);
    }
}
