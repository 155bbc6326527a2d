/*
 * Tests that drive a OneNote add-in end to end. One test runs the host program with a scripted
 * command and checks its transcript. The others connect the add-in on a single-threaded apartment,
 * hand a ribbon command to its callback and capture the note form it opens. Click owns that whole
 * cycle: connect, invoke, pump Windows Forms messages until the form appears, read its fields
 * through NoteForm, then disconnect. Any exception on that thread is carried back and rethrown on
 * the test thread. Parallel runs are off, so only one test at a time touches process-wide state
 * such as Application.OpenForms.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using BelreVo.DPIUtils;
using Extensibility;
using Microsoft.Office.Core;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.OneNote.Tests
{
    public class OneNoteAddinTests
    {
        /// <summary>
        /// The research-note form that a ribbon command opened, as the user sees it: its fields by name.
        /// </summary>
        private sealed class NoteForm
        {
            public string Title, Link, Description;
            public string[] Attachments;

            public static NoteForm Read(Form form)
            {
                // Find searches child controls recursively by name, and Single throws unless
                // exactly one matches, so a renamed or duplicated field fails the test here;
                // attachment items must all be strings or the cast throws.
                Control Find(string name) => form.Controls.Find(name, true).Single();
                return new NoteForm
                {
                    Title = Find("Title").Text,
                    Link = Find("Link").Text,
                    Description = Find("Description").Text,
                    Attachments = ((ListBox)Find("Attachments")).Items.Cast<string>().ToArray()
                };
            }
        }

        /// <summary>
        /// Connects the add-in to OneNote as OneNote does and clicks one of its ribbon commands on a
        /// single-threaded apartment. The ribbon itself needs the IRN product, which the licence
        /// stand-in never grants, so the command is handed to the add-in's ribbon callback directly.
        /// The form the command shows, modal or not, is read and closed.
        /// </summary>
        private static NoteForm Click(string control)
        {
            // Both are written on the STA thread and read only after Join, which makes those
            // writes visible to the test thread.
            NoteForm shown = null;
            Exception failure = null;
            var thread = new Thread(() =>
            {
                try
                {
                    var addin = new OneNoteAddin();
                    // OnConnection takes the custom array by ref, so it needs a variable; the same
                    // one is passed to OnDisconnection.
                    Array custom = new object[0];
                    addin.OnConnection(new Microsoft.Office.Interop.OneNote.Application(), ext_ConnectMode.ext_cm_Startup, addin, ref custom);
                    // Forms already open are recorded so the search below picks only the note form
                    // this command opens.
                    var before = Application.OpenForms.Cast<Form>().ToList();
                    void ReadAndClose(object sender, EventArgs e)
                    {
                        var form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Text == "Internal Research Note" && !before.Contains(f));
                        // Both Idle and the polling loop call this handler, so it does nothing
                        // until the form exists and nothing after it has been read once.
                        if (form == null || shown != null)
                            return;
                        shown = NoteForm.Read(form);
                        form.Close();
                    }
                    // Idle catches a modal form: ShowDialog runs its own message loop, which
                    // raises Idle while the dialog is up, so the form is read and closed from
                    // inside that loop and ProcessRibbonCommand can return.
                    Application.Idle += ReadAndClose;
                    addin.ProcessRibbonCommand(new RibbonControlClass(control, null));
                    // For a modeless form, messages are pumped and the form looked for directly;
                    // 250 passes of 20 ms wait about five seconds before giving up with shown
                    // still null.
                    for (int i = 0; i < 250 && shown == null; i++)
                    {
                        Application.DoEvents();
                        ReadAndClose(null, EventArgs.Empty);
                        Thread.Sleep(20);
                    }
                    Application.Idle -= ReadAndClose;
                    addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
                }
                catch (Exception e)
                {
                    failure = e;
                }
            });
            // Windows Forms and COM objects here need a single-threaded apartment, and the
            // apartment state must be set before Start.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
            // The caught exception is kept as the inner one so its stack trace shows where the STA
            // body failed.
            if (failure != null)
                throw new Exception("The STA body failed", failure);
            return shown;
        }

        [Fact]
        public void OneNoteConnectsTheAddinButWithoutTheIrnProductItsRibbonIsEmpty()
        {
            var output = new StringWriter();
            // Run reads one command name from the script and writes a transcript; exit code 0
            // alongside "refused" shows the host ran normally even though the command was not
            // allowed.
            Assert.Equal(0, global::OfficeHost.Program.Run(new[] { "onenote" }, new StringReader("buttonPage\n"), output));

            Assert.Contains("OfficeHost: Microsoft OneNote 16.0 connected the add-in", output.ToString());
            Assert.Contains("Ribbon: none", output.ToString());
            Assert.Contains("buttonPage: refused", output.ToString());
            Assert.Contains("OfficeHost: add-in disconnected", output.ToString());
        }

        [Fact]
        public void ThePageCopiedToANoteGivesItsTitleAndItsTextWithoutTheTitleLine()
        {
            var note = Click("buttonPage");

            Assert.Equal("ACME Q3 call", note.Title);
            // Line breaks are first made LF and then CRLF, so the check holds whether the text box
            // returns LF or CRLF breaks.
            Assert.Equal("Revenue up 12% on the year, margins flat.\r\nGuidance kept for the full year.\r\n", note.Description.Replace("\r\n", "\n").Replace("\n", "\r\n"));
            Assert.Empty(note.Attachments);
        }

        [Fact]
        public void AttachingThePageAsPdfPublishesItForTheNoteAndRemovesTheFileOnceTheNoteIsClosed()
        {
            var note = Click("buttonAttachPDFPage");

            Assert.Equal("ACME Q3 call", note.Title);
            var attachment = Assert.Single(note.Attachments);
            // The PDF is published in the temp folder under the page title, and since Click closes
            // the form before returning, the file must already be gone.
            Assert.StartsWith(Path.Combine(Path.GetTempPath(), "ACME Q3 call"), attachment);
            Assert.EndsWith(".pdf", attachment);
            Assert.False(File.Exists(attachment));
        }

        [Fact]
        public void ALinkToANoteNamesTheNotebookAndItsSharedPath()
        {
            var note = Click("buttonAddLink");

            Assert.Equal("Research", note.Title);
            Assert.Equal(@"onenote:\\\\\fileserver\research\Research", note.Link);
        }

        [Fact]
        public void IconsAreScaledToTheScreenWithLargeOnesTwiceTheSmall()
        {
            float dpi;
            // Graphics from the null window handle reports the screen's DPI.
            using (var graphics = Graphics.FromHwnd(IntPtr.Zero))
                dpi = graphics.DpiX;

            // 96 DPI is the baseline and the cast truncates: at 144 DPI, small is (int)(16 × 144 /
            // 96) = 24 and large is 48, twice the small.
            Assert.Equal((int)(16.0 * dpi / 96), DPIScaler.Scale(IconSize.Small).Width);
            Assert.Equal((int)(32.0 * dpi / 96), DPIScaler.Scale(IconSize.Large).Width);
        }
    }
}
