// Stands in for Office (Excel): the hyperlinks of a worksheet or of a range's cells, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("8C5E2A91-4F37-4B06-9D1E-A7C3B5F0E264")]
    public interface Hyperlinks : IEnumerable
    {
        int Count { get; }

        /// <summary>A hyperlink by its 1-based position.</summary>
        [IndexerName("_Default")]
        Hyperlink this[object Index] { get; }

        /// <summary>Links the Anchor range's cell to Address; TextToDisplay, when given, becomes the cell's value.</summary>
        Hyperlink Add(object Anchor, string Address, [Optional] object SubAddress, [Optional] object ScreenTip, [Optional] object TextToDisplay);
    }

    public class HyperlinksClass : Hyperlinks
    {
        private readonly WorksheetClass _sheet;
        private readonly RangeClass _within;

        /// <summary>The hyperlinks of a sheet, or of the cells of a range on it.</summary>
        internal HyperlinksClass(WorksheetClass sheet, RangeClass within = null)
        {
            _sheet = sheet;
            _within = within;
        }

        private List<HyperlinkClass> List => _sheet.HyperlinkList.Where(h => _within == null || _within.Holds(h.Row, h.Column)).ToList();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Hyperlink this[object Index]
        {
            get
            {
                var list = List;
                return Index is int position && position >= 1 && position <= list.Count ? list[position - 1] : throw A1.Error("No hyperlink " + Index + ".");
            }
        }

        public Hyperlink Add(object Anchor, string Address, [Optional] object SubAddress, [Optional] object ScreenTip, [Optional] object TextToDisplay)
        {
            var cell = Anchor as RangeClass ?? throw A1.Error("A hyperlink is anchored on a range.");
            _sheet.HyperlinkList.RemoveAll(h => h.Row == cell.Row1 && h.Column == cell.Column1);
            var hyperlink = new HyperlinkClass(_sheet, cell.Row1, cell.Column1, Address ?? "", TextToDisplay as string ?? Address ?? "");
            _sheet.HyperlinkList.Add(hyperlink);
            if (TextToDisplay is string text)
                cell.Value2 = text;
            return hyperlink;
        }

        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }
}
