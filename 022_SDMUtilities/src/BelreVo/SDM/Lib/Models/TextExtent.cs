using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Serialization;
using SDMUtilities.Models;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// A piece of text selected in a source document; its text is what is exported and what the
    /// number format parser reads. <see cref="Null"/> stands for no selection.
    /// </summary>
    public class TextExtent : ICultureDependent
    {
        public static readonly TextExtent Null = new TextExtent();

        private static long _lastId;

        private TextExtent()
        {
            Text = string.Empty;
        }

        public TextExtent(string text, PageRect location, int pageRotation)
        {
            Text = text ?? string.Empty;
            Location = location;
            PageRotation = pageRotation;
        }

        /// <summary>
        /// A table as the table finder reports it (a PdfTable's XML): its text is the XML, its
        /// location, rotation and index those of the table's Location element.
        /// </summary>
        public TextExtent(string tableXml)
        {
            Text = tableXml ?? string.Empty;
            PdfTable table;
            using (var reader = new StringReader(Text))
            {
                table = (PdfTable)new XmlSerializer(typeof(PdfTable)).Deserialize(reader);
            }

            var location = table.Items?.OfType<PdfTableLocation>().FirstOrDefault();
            if (location != null)
            {
                var page = Convert.ToInt32(location.Page);
                Location = location.Block == null ? new PageRect(0, 0, 0, 0, page) : new PageRect(new Rect(location.Block), page);
                PageRotation = Convert.ToInt32(location.Rotation);
                TableIndex = Convert.ToInt32(location.TableIndex);
            }
        }

        /// <summary>A table cell at a row and column (both from 1, or -1 when not known).</summary>
        public TextExtent(PdfTableTRTD cell, int pageRotation, int pageNumber, int row, int column)
            : this(cell.Value, cell.Block == null ? new PageRect(0, 0, 0, 0, pageNumber) : new PageRect(new Rect(cell.Block), pageNumber), pageRotation)
        {
            IsNumeric = string.Equals(cell.Numeric, "true", StringComparison.OrdinalIgnoreCase) || cell.Numeric == "1";
            Row = row;
            Column = column;
        }

        /// <summary>Distinct for every extent made in this process.</summary>
        public long Id { get; } = Interlocked.Increment(ref _lastId);

        public bool Empty => this == Null || (Text.Length == 0 && Location.Empty);

        public string InnerText => Text;

        public bool IsNumeric { get; private set; }

        public int Row { get; private set; } = -1;

        public int Column { get; private set; } = -1;

        /// <summary>The table the extent stands in (from 0); -1 outside a table.</summary>
        public int TableIndex { get; set; } = -1;

        public int TableRowIndex { get; set; } = -1;

        public int TableColumnIndex { get; set; } = -1;

        public int TableRowCount { get; set; }

        public int TableColumnCount { get; set; }

        public int TableRotation { get; set; }

        public bool InSidePdfTable => TableIndex >= 0;

        /// <summary>On the same page with vertical spans that overlap (Y grows upward).</summary>
        public bool IsInSameLine(TextExtent other) =>
            PageNumber == other.PageNumber && Location.Bottom < other.Location.Top && Location.Top > other.Location.Bottom;

        /// <summary>On the same page with horizontal spans that overlap.</summary>
        public bool IsInSameColumn(TextExtent other) =>
            PageNumber == other.PageNumber && Location.Left < other.Location.Right && Location.Right > other.Location.Left;

        /// <summary>On the same line with a gap between the two no wider than the line is high.</summary>
        public bool IsNextTo(TextExtent other)
        {
            if (!IsInSameLine(other))
            {
                return false;
            }

            var gap = Math.Max(other.Location.Left - Location.Right, Location.Left - other.Location.Right);
            return gap <= Math.Max(Location.BoundingBox.Height, other.Location.BoundingBox.Height);
        }

        /// <summary>The two texts joined by a space, over the rectangle that holds both.</summary>
        public TextExtent MergeWith(TextExtent other) =>
            new TextExtent(Text + " " + other.Text, new PageRect(Location.BoundingBox.MergeWith(other.Location.BoundingBox), PageNumber), PageRotation);

        /// <summary>The extent's own left and right with the line's top and bottom.</summary>
        public Rect GetVerticallyExpandedRect(Rect lineRect) => new Rect(Location.Left, lineRect.Top, Location.Right, lineRect.Bottom);

        public string Text { get; private set; }

        /// <summary>Where the text stands: its page and its rectangle on that page.</summary>
        public PageRect Location { get; private set; }

        public int PageRotation { get; private set; }

        public int PageNumber => Location.Page;

        public string CultureDependentContent => Text;

        public static bool IsNullOrEmpty(TextExtent extent) => extent == null || extent == Null || extent.Text.Length == 0;
    }
}
