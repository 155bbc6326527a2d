// Interop assembly of the program's native Internal Research Notes dialog, written from its callers
// (023's OneNote add-in): a launcher is filled with the note's title, description, link and
// attachments, then shows the note form, modal (runToCompletion) or not (startAsynchronously).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace BelreVo.Interop.IRNDialog
{
    [ComVisible(true), Guid("3C7E5A19-84B2-4D6F-9E01-B5A2C8D4F736"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IIRNLauncher
    {
        [DispId(1)] string title { get; set; }
        [DispId(2)] string descriptionPlain { get; set; }
        [DispId(3)] string descriptionHtml { get; set; }
        [DispId(4)] string link { get; set; }

        /// <summary>The window that owns the form, 0 for none.</summary>
        [DispId(5)] ulong parent { get; set; }

        [DispId(6)] void attachFile(string path);

        /// <summary>Shows the form and returns when the user closes it.</summary>
        [DispId(7)] void runToCompletion();

        /// <summary>Shows the form and returns at once.</summary>
        [DispId(8)] void startAsynchronously();
    }

    [ComImport, Guid("9A41D6E2-5B37-4C80-A2F9-0E6D3B7C1A58"), CoClass(typeof(IRNLauncherClass))]
    public interface IRNLauncher : IIRNLauncher
    {
    }

    [ComVisible(true), Guid("E2B7C5A0-1F94-4D3E-8B6A-72C0D9F14E35"), ProgId("IRNDialog.IRNLauncher")]
    [ClassInterface(ClassInterfaceType.None)]
    public class IRNLauncherClass : IRNLauncher
    {
        private readonly List<string> _attachments = new List<string>();

        public string title { get; set; } = "";
        public string descriptionPlain { get; set; } = "";
        public string descriptionHtml { get; set; } = "";
        public string link { get; set; } = "";
        public ulong parent { get; set; }

        public void attachFile(string path)
        {
            if (!string.IsNullOrEmpty(path))
                _attachments.Add(path);
        }

        public void runToCompletion()
        {
            using (var form = new NoteForm(this))
                form.ShowDialog(parent == 0 ? null : new Owner(parent));
        }

        public void startAsynchronously()
        {
            var form = new NoteForm(this);
            form.FormClosed += (sender, e) => form.Dispose();
            form.Show(parent == 0 ? null : new Owner(parent));
        }

        private sealed class Owner : IWin32Window
        {
            public Owner(ulong handle)
            {
                Handle = new IntPtr((long)handle);
            }

            public IntPtr Handle { get; }
        }

        /// <summary>
        /// The note form: title, description and link as given, for the user to edit, and the files to
        /// attach. OK keeps the edits in the launcher; Cancel drops them.
        /// </summary>
        private sealed class NoteForm : Form
        {
            public NoteForm(IRNLauncherClass note)
            {
                Text = "Internal Research Note";
                ClientSize = new Size(520, 420);
                var titleBox = new TextBox { Name = "Title", Text = note.title, Dock = DockStyle.Top };
                var linkBox = new TextBox { Name = "Link", Text = note.link, Dock = DockStyle.Top };
                var attachments = new ListBox { Name = "Attachments", Dock = DockStyle.Bottom, Height = 80 };
                attachments.Items.AddRange(note._attachments.ToArray());
                var description = new TextBox { Name = "Description", Text = note.descriptionPlain, Multiline = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill };
                var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
                var cancel = new Button { Name = "Cancel", Text = "Cancel", DialogResult = DialogResult.Cancel };
                var ok = new Button { Name = "OK", Text = "OK", DialogResult = DialogResult.OK };
                buttons.Controls.AddRange(new Control[] { cancel, ok });
                Controls.AddRange(new Control[] { description, linkBox, titleBox, attachments, buttons });
                AcceptButton = ok;
                CancelButton = cancel;
                FormClosed += (sender, e) =>
                {
                    if (DialogResult != DialogResult.OK)
                        return;
                    note.title = titleBox.Text;
                    note.link = linkBox.Text;
                    if (description.Text != note.descriptionPlain)
                    {
                        note.descriptionPlain = description.Text;
                        note.descriptionHtml = System.Net.WebUtility.HtmlEncode(description.Text);
                    }
                };
            }
        }
    }
}
