/*
 * Tests of the link-library wrappers. SourceWrapper turns a PDF selection into a link source,
 * DMTableWrapper gives table cells their sources and tidies the table, and DocDefnWrapper records
 * a PDF document's location and sizes. Each test builds the wrappers directly and checks the
 * values they hand to the underlying link objects.
 */
using System.Drawing;
using System.Globalization;
using System.Linq;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Models;
using DMLinkLibB;
using Xunit;

namespace BelreVo.SDM.BeldeRix.Tests
{
    public class SourceWrapperTests
    {
        [Fact]
        public void PdfSelectionBecomesTheLinkSource_WithItsRectangleAppAndParsedValue()
        {
            var docDefn = new DocDefnWrapper { FdsDocName = "Annual report" };
            var source = new SourceWrapper();
            // A flowing-text extent: the text, top-left (10, 20), bottom-right (90, 40), page 3,
            // rotation 90, all copied into the link's PDF fields.
            var extent = new FlowingTextExtent("1.234,5", new Point(10, 20), new Point(90, 40), 3, 90);

            // Under de-DE the period groups thousands and the comma marks decimals, so "1.234,5"
            // becomes the update value 1234.5.
            source.SetSourceProperties(extent, true, docDefn, true, new CultureInfo("de-DE"), "1.234,5",
                iSource.SelectionMode.Flowing);

            var link = source.LinkSource;
            Assert.Equal(new[] { 10, 20, 90, 40, 3, 90 },
                new[] { link.PDFRectLeft, link.PDFRectTop, link.PDFRectRight, link.PDFRectBottom, link.PDFPageNumber, link.PDFRectRotation });
            Assert.Equal(iSource.SelectionMode.Flowing, link.PDFSelectionMode);
            // The expected source app differs from the one in the block-selection test below.
            Assert.Equal(iLinkLibConst.dmSourceApp.dmSourceAppDocMgrPdfOnline, link.SourceApp);
            Assert.Equal("Annual report", link.DocDefn.FdsDocName);
            Assert.Equal(1234.5, link.get_UpdateValue());
        }

        [Fact]
        public void BlockSelection_TakesThePageBox_AndKeepsTextThatIsNoNumber()
        {
            var source = new SourceWrapper();
            // The page rectangle's four numbers become left, top, right and bottom in the order
            // given.
            var extent = new TextExtent("Revenue", new PageRect(5, 50, 60, 30, 1), 0);

            source.SetSourceProperties(extent, false, new DocDefnWrapper(), true, CultureInfo.InvariantCulture, "Revenue");

            Assert.Equal(new[] { 5, 50, 60, 30 },
                new[] { source.PDFRectLeft, source.PDFRectTop, source.PDFRectRight, source.PDFRectBottom });
            Assert.Equal(iLinkLibConst.dmSourceApp.dmSourceAppDocMgrPdf, source.LinkSource.SourceApp);
            // Text that does not parse as a number stays as text in the update value.
            Assert.Equal("Revenue", source.LinkSource.get_UpdateValue());
        }
    }

    public class DMTableWrapperTests
    {
        [Fact]
        public void CellsGetTheirSource_AndTextCellsLoseItUnlessTableTextIsLinked()
        {
            var dmTable = new iDMTable();
            dmTable.Create(2, 2);
            var table = new DMTableWrapper(dmTable);
            var source = new SourceWrapper();
            table.SetTableCellSource(source, "Sales", false, 1, 1);
            table.SetTableCellSource(source, "42", true, 1, 2);
            table.SetTableCellSource(source, "", true, 2, 2);
            // (3, 3) lies outside the 2×2 table; the test expects no cell for it, which is why
            // only three cells exist.
            table.SetTableCellSource(source, "lost", true, 3, 3);

            // With false, cells whose text is no number lose their source: "Sales" and the empty
            // (2, 2) do, while "42" keeps it.
            table.AdjustTableCellSource(false);

            var cells = dmTable.Cells().ToDictionary(c => (c.RowIndex, c.ColIndex));
            Assert.Equal(3, cells.Count);
            Assert.Null(cells[(1, 1)].Source);
            Assert.Same(source.LinkSource, cells[(1, 2)].Source);
            Assert.Null(cells[(2, 2)].Source);
        }

        [Fact]
        public void FormatCharactersJoinTheirNumbers_AndBlankRowsAndColumnsGo()
        {
            var dmTable = new iDMTable();
            dmTable.Create(3, 4);
            var table = new DMTableWrapper(dmTable);
            var source = new SourceWrapper();
            // Cells in a 3×4 table: "$" to the left of "1,200", and "12" in row 3 with "%" to its
            // right.
            table.SetTableCellSource(source, "$", false, 1, 1);
            table.SetTableCellSource(source, "1,200", true, 1, 2);
            table.SetTableCellSource(source, "12", true, 3, 2);
            table.SetTableCellSource(source, "%", false, 3, 3);

            // The order matters: format characters join their numbers first, which empties their
            // own cells. Deleting blank rows then moves row 3 up to row 2, and deleting blank
            // columns moves column 2 to column 1, giving (1, 1) "$1,200" and (2, 1) "12%".
            table.ConsolidateFormatChars();
            table.DeleteBlankRows();
            table.DeleteBlankColumns();

            var cells = dmTable.Cells().Where(c => c.Text != "").Select(c => (c.RowIndex, c.ColIndex, c.Text)).ToList();
            Assert.Equal(new[] { (1, 1, "$1,200"), (2, 1, "12%") }, cells);
        }
    }

    public class DocDefnWrapperTests
    {
        [Fact]
        public void APdfDocumentIsFoundAtItsLocation()
        {
            var docDefn = new DocDefnWrapper();
            // The arguments are the path, the header text, the document size 12 and the file size
            // 34567, as the assertion below reads them back.
            docDefn.LoadFromPDFDoc(@"C:\Reports\annual.pdf", "%PDF-1.5", 12, 34567);
            var source = new SourceWrapper { DocDefn = docDefn };

            // The PDF's path is expected to be the only possible location.
            Assert.Equal(new object[] { @"C:\Reports\annual.pdf" }, docDefn.PossibleDocLocations().Cast<object>().ToArray());
            Assert.Equal(new object[] { 12, 34567, "%PDF-1.5" },
                new object[] { source.LinkSource.DocDefn.DocSize, source.LinkSource.DocDefn.FileSize, source.LinkSource.DocDefn.DocBodyStart });
        }
    }
}
