/*
 * Builds one PowerPoint slide holding a formatted text box, a filled rectangle and a filled-in 2
 * by 2 table, then checks what the extractors read back from it. The first extractor is tested on
 * an Application, where it reads the active presentation, and on a presentation with slide
 * filters. It is also tested for the error it reports when nothing is open. The second extractor
 * is driven by a JSON query that picks fields and filters shapes. xUnit creates a new instance of
 * the class for each test, so every test starts from a freshly built presentation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Newtonsoft.Json;
using Xunit;
using SlideRange = BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.SlideRange;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Tests
{
    /// <summary>Extraction of a presentation of the stand-in PowerPoint into the extractor's schema.</summary>
    public class PresentationExtractionTests
    {
        /// <summary>
        /// Each test gets its own Application; the presentation added to it in the constructor
        /// becomes the active presentation that the Application-based extractor reads.
        /// </summary>
        private readonly Application _app = new Application();
        private readonly Presentation _presentation;
        private readonly Slide _slide;

        /// <summary>A slide with a text box (a bold red first paragraph), a blue rectangle and a 2 by 2 table.</summary>
        public PresentationExtractionTests()
        {
            _presentation = _app.Presentations.Add();
            _slide = _presentation.Slides.Add(1, PpSlideLayout.ppLayoutTitleOnly);
            var box = _slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 20, 300, 50);
            // PowerPoint separates paragraphs with a carriage return, so this text makes the two
            // paragraphs that the first test counts.
            box.TextFrame.TextRange.Text = "Quarterly results\rRevenue grew";
            // Paragraphs(1, 1) covers only the first paragraph, so the bold and the colour apply
            // to the heading alone and the second paragraph stays unbolded.
            var heading = box.TextFrame.TextRange.Paragraphs(1, 1);
            heading.Font.Bold = MsoTriState.msoTrue;
            // Office packs an RGB value with red in the low byte, so 0x0000FF is red and the
            // extractor is expected to report it as "#FF0000".
            heading.Font.Color.RGB = 0x0000FF;
            var rectangle = _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 100, 100, 50, 50);
            // By the same byte order 0xFF0000 is blue, which the extractor reports as "#0000FF".
            rectangle.Fill.ForeColor.RGB = 0xFF0000;
            // The arguments are rows, columns, left, top, width and height; the left of 80 puts
            // the table inside the query's Left > 50 filter in the JSON query test.
            var table = _slide.Shapes.AddTable(2, 2, 80, 200, 400, 80);
            // Interop cells are numbered from 1, while extracted rows and cells are indexed from
            // 0, so Cell(2, 2) is read back as rows[1].Cells[1].
            table.Table.Cell(1, 1).Shape.TextFrame.TextRange.Text = "Region";
            table.Table.Cell(2, 2).Shape.TextFrame.TextRange.Text = "42";
        }

        [Fact]
        public void Extract_ActivePresentation_GivesSlidesShapesTextTablesAndColours()
        {
            var extracted = new OfficeInteropPresentationExtractor(_app).Extract();

            var slide = Assert.Single(extracted.Slides);
            Assert.Equal(_slide.SlideID, slide.SlideId);
            // The shapes are expected in the order they were added, under PowerPoint's default
            // names.
            Assert.Equal(new[] { "TextBox 1", "Rectangle 2", "Table 3" }, slide.Shapes.Select(s => s.Name));

            var text = slide.Shapes[0].TextFrame;
            Assert.Equal("Quarterly results\rRevenue grew", text.Text);
            Assert.Equal(2, text.Paragraphs.Count);
            // The heading has one uniform format, so it is expected to come back as a single run.
            var headingFont = text.Paragraphs[0].Runs.Single().RunFormat.Font;
            Assert.True(headingFont.Bold);
            Assert.Equal("#FF0000", headingFont.Fill.ForeColor.Rgb);
            Assert.False(text.Paragraphs[1].Runs.Single().RunFormat.Font.Bold);

            var fill = slide.Shapes[1].Fill;
            Assert.Equal(FillType.Solid, fill.Type);
            Assert.Equal("#0000FF", fill.ForeColor.Rgb);
            // The rectangle's colour was set explicitly, so its type is RGB; the text box's fill
            // was never set, so its colour is expected to be a scheme colour.
            Assert.Equal(ColorFormatType.RGB, fill.ForeColor.Type);
            Assert.Equal(ColorFormatType.Scheme, slide.Shapes[0].Fill.ForeColor.Type);

            var rows = slide.Shapes[2].Table.Rows;
            Assert.Equal("Region", rows[0].Cells[0].Shape.TextFrame.Text);
            Assert.Equal("42", rows[1].Cells[1].Shape.TextFrame.Text);
            Assert.Equal(2, slide.Shapes[2].Table.Columns.Count);
        }

        [Fact]
        public void Extract_WithSlideRangesAndSections_ReadsOnlyWhatTheFilterAsks()
        {
            var second = _presentation.Slides.Add(2, PpSlideLayout.ppLayoutBlank);
            var third = _presentation.Slides.Add(3, PpSlideLayout.ppLayoutBlank);
            // Only SlidesFilter and IncludeSlideRanges are set, so the designs and page setup are
            // expected to stay unread (null).
            var options = new ExtractorFilterOptions
            {
                SlidesFilter = new SlidesFilterOptions(),
                IncludeSlideRanges = new List<SlideRange> { SlideRange.FromIndexRange(1, 1), SlideRange.FromSlideId(third.SlideID.ToString()) }
            };

            // This extractor works on the given presentation instead of looking up the
            // application's active one.
            var extracted = new OfficeInteropPresentationExtractor(_presentation).Extract(options);

            // With slides at positions 0, 1 and 2, index range 1..1 picks the second slide and the
            // slide id picks the third; the first slide matches neither, so it is left out.
            Assert.Equal(new int?[] { second.SlideID, third.SlideID }, extracted.Slides.Select(s => s.SlideId));
            Assert.Null(extracted.Designs);
            Assert.Null(extracted.PageSetup);
        }

        [Fact]
        public void Extract_WithoutAnOpenPresentation_ReportsMissingActivePresentation()
        {
            // Closing the only presentation leaves the application with no active presentation.
            _presentation.Close();
            var failure = Assert.Throws<OfficeExtractorPowerPointException>(() => new OfficeInteropPresentationExtractor(_app).Extract());
            Assert.Equal("MissingActivePresentation", failure.ErrorCode);
            // The second extractor checks its presentation argument before reading anything.
            Assert.Throws<ArgumentNullException>(() => new OfficeInteropPresentationExtractor2().Extract(null));
        }

        [Fact]
        public void Extract2_ReadsTheFieldsAndShapesThatTheQueryJsonSelects()
        {
            // In the query, true selects a field, a nested object selects the parts of a
            // sub-object to read, and $where filters the shapes of each slide.
            var query = JsonConvert.DeserializeObject<PresentationQuery>(@"{
                ""Slides"": { ""SlideId"": true, ""Shapes"": {
                    ""Name"": true,
                    ""Fill"": { ""ForeColor"": { ""Rgb"": true } },
                    ""TextFrame"": { ""Paragraphs"": { ""Runs"": { ""Text"": true, ""RunFormat"": { ""Font"": { ""Bold"": true } } } } },
                    ""Table"": { ""Rows"": { ""Cells"": { ""Shape"": { ""TextFrame"": { ""Text"": true } } } } },
                    ""$where"": { ""Left"": { ""$gt"": 50 } } } } }");

            // Left > 50 keeps the rectangle (left 100) and the table (left 80) and drops the text
            // box (left 10).
            var extracted = new OfficeInteropPresentationExtractor2().Extract(_presentation, query);

            var slide = Assert.Single(extracted.Slides);
            Assert.Equal(_slide.SlideID, slide.SlideId);
            // Fields the query does not select come back null. This includes Left, even though the
            // $where filter reads it.
            Assert.Null(slide.Name);
            Assert.Equal(new[] { "Rectangle 2", "Table 3" }, slide.Shapes.Select(s => s.Name));
            Assert.Equal("#0000FF", slide.Shapes[0].Fill.ForeColor.Rgb);
            Assert.Null(slide.Shapes[0].Left);
            Assert.Equal("42", slide.Shapes[1].Table.Rows[1].Cells[1].Shape.TextFrame.Text);
        }

        [Fact]
        public void IsNullRulesMatchNullOnlyWhenTrueAndSetValuesOnlyWhenFalse()
        {
            // IsNull = true matches only null, and IsNull = false matches only a set value; both
            // the int predicate and the compiled string predicate are checked.
            Assert.True(new IntPredicate { IsNull = true }.Matches(null));
            Assert.False(new IntPredicate { IsNull = true }.Matches(3));
            Assert.True(new IntPredicate { IsNull = false }.Matches(3));
            Assert.False(new IntPredicate { IsNull = false }.Matches(null));
            Assert.True(new CompiledStringPredicate(new StringPredicate { IsNull = false }).Matches("Title"));
            Assert.False(new CompiledStringPredicate(new StringPredicate { IsNull = false }).Matches(null));
        }
    }
}
