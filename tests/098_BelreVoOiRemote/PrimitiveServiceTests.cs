/*
 * Two tests that drive the Office interop applications directly, each deleting its temp file in a
 * finally block. The first builds two presentations, saves one to a temp path and sets the second
 * one's window to its second slide. It then asks the slide-image service for images, naming only
 * the saved presentation and no slide ids, and expects exactly one image, carrying the id of the
 * slide on screen. The second puts the same misspelt word in a formula and in a typed value, adds
 * an AutoCorrect replacement and a custom dictionary file, and runs the spell check.
 */
using System.IO;
using System.IO.Abstractions;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet;
using BelreVo.Utilities.Office.OiRemote.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OiRemote.Tests
{
    /// <summary>
    /// Primitives the page calls, run on the Office stand-ins as the handlers' factories wire their services:
    /// the slide images (presentation.experimental.getSlideImagesAsBase64) and the spell check of a workbook.
    /// </summary>
    public class PrimitiveServiceTests
    {
        [Fact]
        public void WithoutSlideIdsTheActiveSlideIsExportedEvenWhenAnotherPresentationIsNamed()
        {
            var app = new PowerPoint.ApplicationClass();
            var other = app.Presentations.Add();
            other.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank);
            // A random name under the temp folder gives SaveAs a real file for the reference to
            // point at.
            string otherPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".pptx");
            other.SaveAs(otherPath);
            var active = app.Presentations.Add();
            active.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank);
            var activeSlide = active.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutBlank);
            // The expected id is slide 2's, so the view must sit on it; if slide 1 were current
            // the assertion could not tell the two cases apart.
            active.Windows[1].View.GotoSlide(2);

            try
            {
                var wrapper = new PowerPointApplicationWrapper(new PowerPointApplication(app));
                // The exporter's delegate invokes each cleanup action it is handed immediately
                // instead of holding it.
                var service = new GetSlideImagesAsBase64PrimitivesService(wrapper, new PresentationByRefLocator(wrapper),
                    new PowerPointSlideSelector(), new PowerPointExporter(new FileSystem(), cleanup => cleanup()));

                // The reference names the other presentation by path and the options carry no
                // slide ids; the small 40 by 30 size keeps the export cheap.
                var result = service.GetSlideImagesAsBase64(new GetSlideImagesAsBase64PrimitiveOptions
                {
                    PresentationRef = new PresentationRef(null, otherPath),
                    Width = 40,
                    Height = 30,
                });

                Assert.False(result.HasError);
                // Assert.Single fails unless exactly one image came back; SlideID is compared in
                // its string form.
                Assert.Equal(activeSlide.SlideID.ToString(), Assert.Single(result.Data).SlideId);
            }
            finally
            {
                File.Delete(otherPath);
            }
        }

        [Fact]
        public void TheSpellCheckCorrectsTypedTextAndLeavesAFormulaWhoseTextItWouldCorrect()
        {
            var app = new Excel.ApplicationClass();
            var sheet = (Excel.Worksheet)app.Workbooks.Add().Worksheets[1];
            // The formula's text literal contains the same misspelling as B1.
            sheet.Range["A1"].Formula = "=\"teh cat\"";
            sheet.Range["B1"].Value2 = "teh dog";
            app.AutoCorrect.AddReplacement("teh", "the");
            string dictionary = Path.GetTempFileName();
            // The dictionary holds every other word in the two cells.
            File.WriteAllLines(dictionary, new[] { "the", "cat", "dog" });

            try
            {
                new SpellCheckService(app).CheckSpelling(new SpellCheckOptions { Settings = new SpellCheckSettings { CustomDictionaryPath = dictionary } });

                // The formula is expected verbatim, misspelling included.
                Assert.Equal("=\"teh cat\"", (string)sheet.Range["A1"].Formula);
                Assert.Equal("the dog", (string)sheet.Range["B1"].Value2);
            }
            finally
            {
                File.Delete(dictionary);
            }
        }
    }
}
