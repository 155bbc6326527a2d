using System;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Lib.Utilities;
using Xunit;

namespace BelreVo.SDM.Tests
{
    public class ModelTests
    {
        private const string Block = "<Block><Top>{0}</Top><Left>{1}</Left><Bottom>{2}</Bottom><Right>{3}</Right></Block>";

        private static string Cell(string value, bool numeric, int left) =>
            "<TD><Numeric>" + (numeric ? "true" : "false") + "</Numeric><Value>" + value + "</Value>" +
            string.Format(Block, 700, left, 690, left + 40) + "</TD>";

        // A table as the table finder reports it: its location (page 2, rotation 90, table 1) and
        // a row with a label and a number; the label carries a control character from the PDF.
        private static readonly string TableXml =
            "<PdfTable><Location><Page>2</Page><Rotation>90</Rotation><TableIndex>1</TableIndex>" +
            string.Format(Block, 700, 50, 600, 300) + "</Location>" +
            "<TR>" + Cell("Sales\u0001", false, 50) + Cell("1,234", true, 100) + "</TR></PdfTable>";

        [Fact]
        public void TableFromTheFinder_BecomesItsCellsOnItsPage()
        {
            // As the PDF document reads a table: the sanitized XML made a PdfTable, the table's
            // own extent giving page and rotation.
            PdfTable table;
            using (var stream = new XmlSanitizingStream(TableXml))
            {
                table = (PdfTable)new XmlSerializer(typeof(PdfTable)).Deserialize(stream);
            }

            var tableExtent = new TextExtent(new XmlSanitizingStream(TableXml).ReadToEnd());
            var cells = new TextExtentCollection(table, tableExtent.PageNumber, tableExtent.PageRotation);

            Assert.Equal(2, tableExtent.PageNumber);
            Assert.Equal(90, tableExtent.PageRotation);
            Assert.True(tableExtent.InSidePdfTable);
            Assert.Equal(new[] { "Sales", "1,234" }, cells.Select(c => c.Text));
            Assert.Equal(new[] { 1, 2 }, cells.Select(c => c.Column));
            Assert.Equal(new[] { false, true }, cells.Select(c => c.IsNumeric));
            Assert.All(cells, c => Assert.Equal(2, c.PageNumber));
        }

        [Fact]
        public void WordsOfALine_AreNextToEachOtherAndMergeIntoOneExtent()
        {
            var first = new TextExtent("Net", new PageRect(50, 700, 80, 690, 1), 0);
            var second = new TextExtent("sales", new PageRect(85, 700, 120, 690, 1), 0);
            var below = new TextExtent("Total", new PageRect(50, 650, 90, 640, 1), 0);

            Assert.True(first.IsNextTo(second));
            Assert.False(first.IsNextTo(below));
            Assert.True(first.IsInSameColumn(below));

            var merged = first.MergeWith(second);
            Assert.Equal("Net sales", merged.Text);
            Assert.Equal(new PageRect(50, 700, 120, 690, 1).BoundingBox, merged.Location.BoundingBox);
            Assert.Equal(200, first.Location.OverlappedArea(new PageRect(45, 705, 70, 650, 1)));
        }

        [Fact]
        public void LinkArguments_GiveTheDocumentAndPage()
        {
            var args = new LinkNavigateEventArgs("/url:C:\\docs\\report.pdf|/page:3");

            Assert.Contains("report.pdf", args.LinkUrl);
            // The link counts pages from 1, the PDF control from 0.
            Assert.Equal(2, args.PdfPage);
        }

        [Fact]
        public void LinkForATargetControl_IsForwardedAsItsArguments()
        {
            var args = new LinkNavigateEventArgs("https://portal.example/doc.pdf", TargetControlType.NewTab);

            Assert.Equal("/url:https://portal.example/doc.pdf /targetControl:1 ", args.ToOriginalString());
            Assert.False(args.IsEmptyArgs);
        }

        [Fact]
        public void SessionCookieWithoutExpiry_ReadsAsExpired()
        {
            // A Set-Cookie value with no Expires part leaves the expiry unset; the session then
            // fetches a fresh cookie instead of failing.
            var cookie = typeof(Authenticator).GetNestedType("Cookie", BindingFlags.NonPublic);
            var value = Activator.CreateInstance(cookie, "sid=abc; Path=/");

            Assert.True((bool)cookie.GetProperty("IsExpired").GetValue(value));
        }
    }
}
