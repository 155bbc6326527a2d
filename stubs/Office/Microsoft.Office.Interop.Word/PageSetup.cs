// Stands in for Office (Word): a document's page layout and its text columns.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("949B66AB-D5BC-4CF5-87E6-419FEEB06AD2")]
    public interface PageSetup
    {
        /// <summary>The page's width and margins, in points.</summary>
        float PageWidth { get; set; }
        float LeftMargin { get; set; }
        float RightMargin { get; set; }
        WdOrientation Orientation { get; set; }

        TextColumns TextColumns { get; }
    }

    [ComImport, Guid("4E4575C0-677E-46CF-888A-4587F73C6C73")]
    public interface TextColumns
    {
        int Count { get; }

        /// <summary>The columns' width in points: with one column, the page's width between its margins.</summary>
        float Width { get; }
    }

    /// <summary>A letter-size page with inch margins and one text column.</summary>
    public class PageSetupClass : PageSetup, TextColumns
    {
        public float PageWidth { get; set; } = 612;
        public float LeftMargin { get; set; } = 72;
        public float RightMargin { get; set; } = 72;
        public WdOrientation Orientation { get; set; } = WdOrientation.wdOrientPortrait;

        public TextColumns TextColumns => this;

        public int Count => 1;
        public float Width => PageWidth - LeftMargin - RightMargin;
    }
}
