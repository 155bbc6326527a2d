/*
 * Checks that GetLinkedItemTypeinfo reads the category from a live PowerPoint shape: a table shape
 * is a PowerPointTable, and a text box carrying the text-links tag is a TextLink.
 */
using BelreVo.Utilities.Office.PowerPoint;
using Xunit;

namespace BelreVo.Utilities.Office.Tests
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    public class LinkedItemTypeTests
    {
        [Fact]
        public void ALinkedShapesTypeComesFromTheShape_ATableAsPowerPointTableAndTaggedTextAsTextLink()
        {
            var app = new PowerPoint.ApplicationClass();
            var slide = app.Presentations.Add().Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank);
            var table = slide.Shapes.AddTable(2, 2);
            var text = slide.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, 0, 0, 100, 20);
            // Only the tag is added; the text box itself gets no text.
            text.Tags.Add(PowerPointLinkedItemSelection.dmTagPPTTextLinks, "<SrcLMs />");

            Assert.Equal(LinkedItemCategory.PowerPointTable, PowerPointLinkedItemSelection.GetLinkedItemTypeinfo(table).Type);
            Assert.Equal(LinkedItemCategory.TextLink, PowerPointLinkedItemSelection.GetLinkedItemTypeinfo(text).Type);
        }
    }
}
