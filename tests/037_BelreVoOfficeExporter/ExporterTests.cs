/*
 * Creates the Office exporters by ProgId through COM and calls them inside Sta.Run on a
 * single-threaded apartment, with a small base64 PNG built by Png as image input. A failure inside
 * Sta.Run reaches the test as an Exception whose InnerException is the exporter's own, which the
 * assertions unwrap. The Excel test first connects OfficeAddinClass to a new Excel instance and
 * disconnects it in finally. The assembly attribute runs all tests one at a time, since they drive
 * the same Office applications.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using BelreVo.Interop.ApplicationExporter;
using BelreVo.Interop.CoiAddin;
using BelreVo.Utilities.Atlas;
using Extensibility;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.OfficeExporter.Tests
{
    /// <summary>
    /// The exporters as a caller creates them by ProgId, on Office's single-threaded apartment.
    /// </summary>
    public class ExporterTests
    {
        /// <summary>
        /// CreateObject binds late by ProgId, so the exporter is reached through its COM
        /// registration as any caller would reach it.
        /// </summary>
        private static IApplicationExporter Exporter(string progId) => (IApplicationExporter)Microsoft.VisualBasic.Interaction.CreateObject(progId);

        private static string Png()
        {
            // A blank 8 by 6 bitmap is saved as PNG and base64-encoded, the form in which
            // ExportImage takes its image.
            using (var bitmap = new Bitmap(8, 6))
            using (var stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Png);
                return Convert.ToBase64String(stream.ToArray());
            }
        }

        [Fact]
        public void AnImageGoesIntoANewMailOfOutlookAsAPictureInItsWordEditor()
        {
            Sta.Run(() => Exporter("BelreVo.OutlookExporter").ExportImage(Png(), "Link", "Chart of the day"));
        }

        [Fact]
        public void AFileIsAttachedToANewMailAndAMissingOneIsRefused()
        {
            // The file gets a unique name and is deleted in finally, so the second EmbedFile call
            // below names a file that no longer exists and must be refused.
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".txt");
            File.WriteAllText(file, "report");
            try
            {
                Sta.Run(() => Exporter("BelreVo.OutlookExporter").EmbedFile(file, "SaveAs", "Report"));
            }
            finally
            {
                File.Delete(file);
            }

            // The exporter's error is the inner exception of the one Sta.Run throws.
            var refused = Assert.Throws<Exception>(() => Sta.Run(() => Exporter("BelreVo.OutlookExporter").EmbedFile(file, "Link", "Report")));
            Assert.Equal("Failed to add attachment to mailItem.", Assert.IsType<ApplicationExporterException>(refused.InnerException).Message);
        }

        [Fact]
        public void OutlookTakesTextOnlyAsHtmlInLinkModeAndAStreamOnlyWithContent()
        {
            // HTML text in Link mode is accepted.
            Sta.Run(() => Exporter("BelreVo.OutlookExporter").ExportText("<p>Notes</p>", "Link", "html", "Notes"));

            // Plain text in Embed mode is not implemented.
            var text = Assert.Throws<Exception>(() => Sta.Run(() => Exporter("BelreVo.OutlookExporter").ExportText("Notes", "Embed", "PlainText", "Notes")));
            Assert.IsType<NotImplementedException>(text.InnerException);
            // Empty stream content is refused before any mail is made.
            var stream = Assert.Throws<Exception>(() => Sta.Run(() => Exporter("BelreVo.OutlookExporter").EmbedFileFromStream("", "txt", "Link", "Notes")));
            Assert.Equal("File content is empty or null.", stream.InnerException.Message);
            // "Print" is not an export mode, so it is rejected as an argument.
            var mode = Assert.Throws<Exception>(() => Sta.Run(() => Exporter("BelreVo.OutlookExporter").ExportImage(Png(), "Print", "")));
            Assert.IsType<ArgumentException>(mode.InnerException);
        }

        /// <summary>
        /// Excel's export pastes the picture from the clipboard into a new workbook (SaveAs mode). Mono's
        /// clipboard holds no pictures, so here the paste fails: the export is refused and Excel's alert
        /// setting is put back. (Embed and Link first bring Excel to the front through user32, which Mono
        /// lacks.)
        /// </summary>
        [Fact]
        public void IntoTheExcelOfficeRunsAnImageNeedsTheClipboardAndAFailedPasteLeavesAlertsAsTheyWere()
        {
            var addin = new OfficeAddinClass();
            var excel = new Excel.Application();
            Array custom = new object[0];
            // The add-in is connected to this Excel instance before the exporter runs; the empty
            // custom array is passed by ref as OnConnection requires.
            addin.OnConnection(excel, ext_ConnectMode.ext_cm_Startup, addin, ref custom);
            try
            {
                var failure = Assert.Throws<Exception>(() => Sta.Run(() => Exporter("BelreVo.ExcelExporter").ExportImage(Png(), "SaveAs", Path.Combine(Path.GetTempPath(), "chart.xlsx"))));

                Assert.StartsWith("Failed to paste image into ActiveWorksheet", Assert.IsType<ApplicationExporterException>(failure.InnerException).Message);
                // Alerts read true again after the failed paste, and the workbook count is checked
                // to be one.
                Assert.True(excel.DisplayAlerts);
                Assert.Equal(1, excel.Workbooks.Count);
            }
            finally
            {
                // Disconnecting in finally releases the add-in's hold on Excel even when an
                // assertion fails.
                addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            }
        }
    }
}
