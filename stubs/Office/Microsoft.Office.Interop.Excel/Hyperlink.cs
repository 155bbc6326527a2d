// Stands in for Office (Excel): a cell's hyperlink, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("3F7A9D15-62E8-4C40-B1A5-9E2D4C7B08F3")]
    public interface Hyperlink
    {
        string Address { get; set; }
        string TextToDisplay { get; set; }

        /// <summary>Removes the link; the cell keeps its value.</summary>
        void Delete();
    }

    public class HyperlinkClass : Hyperlink
    {
        private readonly WorksheetClass _sheet;

        internal HyperlinkClass(WorksheetClass sheet, int row, int column, string address, string textToDisplay)
        {
            _sheet = sheet;
            Row = row;
            Column = column;
            Address = address;
            TextToDisplay = textToDisplay;
        }

        internal int Row { get; }
        internal int Column { get; }

        public string Address { get; set; }
        public string TextToDisplay { get; set; }

        public void Delete()
        {
            _sheet.HyperlinkList.Remove(this);
        }
    }
}
