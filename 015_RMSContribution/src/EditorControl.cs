/*
 * Exposes a WPF rich-text editor with an attachments list to COM clients by hosting it in a
 * WinForms ElementHost and implementing EditorAPI. Most incoming strings pass through
 * COMService.FixIncomingString first. Calls then go either to the hosted Editor or to a
 * ContributionService, which holds the host, auth, contribution ID and work directory and runs the
 * uploads. LoadContribution and SaveContributionAsync move the description RTF and the attachment
 * files between that work directory and the server. Two change flags, dirty and
 * hasChangedSinceLastSave, are fed from the editor's own Dirty flag, and every reset consumes it.
 */
using RMSContribution.Contribution;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.Integration;

namespace RMSContribution
{
    /// <summary>
    /// ClassInterfaceType.None means COM clients see only the EditorAPI interface, reached through
    /// the fixed GUID and ProgId.
    /// </summary>
    [ComVisible(true)]
    [Guid("4E6E77EE-37DE-4208-9B35-07DF8D5925BC"),
    ProgId("RMSContribution.Editor.1"),
    ClassInterface(ClassInterfaceType.None),
    ComDefaultInterface(typeof(EditorAPI))]
    public class EditorControl : ElementHost, EditorAPI
    {
        Editor editor;
        ContributionService contributionService = new ContributionService();

        /// <summary>
        /// Changes since the host last called SetDirty(false); editor.Dirty is folded into it
        /// lazily.
        /// </summary>
        bool dirty = false;
        /// <summary>
        /// Changes since the last load or save, kept apart from dirty so the host can reset each
        /// one on its own.
        /// </summary>
        bool hasChangedSinceLastSave = false;

        /// <summary>
        /// When true, SaveContributionAsync also converts the description to HTML and uploads it.
        /// </summary>
        private bool htmlConversion = false;

        public EditorControl()
        {
            Logger.Info("Constructor");
            editor = new Editor();
            ((Controls.CustomGridView)editor.attachmentsListView.View).HideOptionalColumns();
            this.Child = editor;
        }

        private static void HandleAppdomainException(object sender, UnhandledExceptionEventArgs args)
        {
            Logger.Error("Uncaught appdomain exception.", (Exception)args.ExceptionObject);
        }

        private static void HandleThreadException(object sender, ThreadExceptionEventArgs t)
        {
            Logger.Error("Uncaught thread exception.", t.Exception);
        }

        public String GetVersion()
        {
            return Settings.Version;
        }

        public void Focus()
        {
            editor.GetTextBox().Focus();
        }

        public void Refresh()
        {
            editor.Refresh();
        }

        public void SetDirty(bool dirty)
        {
            this.dirty = dirty;
            // Resetting dirty clears editor.Dirty, so a pending edit is first carried into
            // hasChangedSinceLastSave. Example: after typing, SetDirty(false) leaves IsDirty()
            // false while HasChangedSinceLastSave() stays true.
            if (!dirty)
            {
                if (editor.Dirty)
                {
                    hasChangedSinceLastSave = true;
                }
                editor.Dirty = false;
            }
        }

        public bool IsDirty()
        {
            // The editor's flag is sticky here: once it is seen, dirty stays true until
            // SetDirty(false), even though editor.Dirty is not cleared.
            if (!dirty && editor.Dirty)
            {
                dirty = true;
            }
            return dirty;
        }

        public void SetHasChangedSinceLastSave(bool hasChangedSinceLastSave)
        {
            this.hasChangedSinceLastSave = hasChangedSinceLastSave;
            // Mirrors SetDirty: pending editor changes are moved into dirty before editor.Dirty is
            // cleared, so neither flag loses them.
            if (!dirty && editor.Dirty)
            {
                dirty = true;
            }
            editor.Dirty = false;
        }

        public bool HasChangedSinceLastSave()
        {
            if (!hasChangedSinceLastSave && editor.Dirty)
            {
                hasChangedSinceLastSave = true;
            }
            return hasChangedSinceLastSave;
        }

        public int CountAttachments()
        {
            return editor.attachmentsListView.Items.Count;
        }

        public void Clear()
        {
            editor.GetTextBox().Clear();
            editor.attachmentsListView.Items.Clear();
        }

        public void ClearText()
        {
            editor.GetTextBox().Clear();
        }

        public void SaveToLocalFile(String localFile)
        {
            localFile = COMService.FixIncomingString(localFile);

            // FileMode.Create truncates an existing file, so the target always holds only the
            // current RTF.
            using (FileStream stream = new FileStream(localFile, FileMode.Create, FileAccess.Write))
            {
                editor.GetTextBox().SaveFile(stream, RichTextBoxStreamType.RichText);
            }
        }

        public void SetLogLevel(String logLevel)
        {
            logLevel = COMService.FixIncomingString(logLevel);
            Logger.LogLevel = logLevel;
        }

        public void SetLogToUrl(String url)
        {
            url = COMService.FixIncomingString(url);
            Logger.Debug("Will log to URL \"" + url + "\"");
            Logger.LogToUrl = url;
        }

        public void Enable()
        {
            editor.Enable();
        }

        public void Disable()
        {
            editor.Disable();
        }

        public void SetReadOnly(bool readOnly)
        {
            editor.SetReadOnly(readOnly);
        }

        public void EnableDebugMode()
        {
            SetLogLevel("DEBUG");
            ((Controls.CustomGridView)editor.attachmentsListView.View).ShowOptionalColumns();
        }

        public void SetSymbol(String symbol)
        {
            symbol = COMService.FixIncomingString(symbol);
            editor.Symbol = symbol;
        }

        public void SetContributionMode(String contributionHost)
        {
            contributionHost = COMService.FixIncomingString(contributionHost);
            if (!contributionHost.Contains("://"))
            {
                contributionHost = "http://" + contributionHost;
            }
            contributionService.ContributionHost = contributionHost;
            // Attachment handling in the editor now goes through the contribution service instead
            // of the previous provider.
            editor.AttachmentProvider = new ContributionAttachmentProvider(this, contributionService);
            Logger.Info("Set Contribution host to \"" + contributionService.ContributionHost + "\".");
            // Started without waiting; HasConnected reads the service's flag afterwards.
            contributionService.TestConnectionAsync();
        }

        public void SetContributionAuth(String contributionAuth)
        {
            contributionService.ContributionAuth = COMService.FixIncomingString(contributionAuth);
        }

        public String SelectFile()
        {
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.InitialDirectory = "c:\\";
            fileDialog.Filter = "All files (*.*)|*.*";
            fileDialog.FilterIndex = 1;
            fileDialog.RestoreDirectory = true;

            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                return fileDialog.FileName;
            }

            return null;
        }

        public String GetContributionHost()
        {
            return contributionService.ContributionHost;
        }

        public String GetContributionId()
        {
            return contributionService.ContributionId;
        }

        public void SetContributionId(String contributionId)
        {
            contributionService.ContributionId = COMService.FixIncomingString(contributionId);
            Logger.Info("Setting contribution ID to \"" + contributionService.ContributionId + "\"");

            // The editor can only be used once the service reports it is ready, so a new ID can
            // disable it.
            if (contributionService.IsReady())
            {
                editor.Enable();
            }
            else
            {
                editor.Disable();
            }
        }

        public void LoadContribution(String contributionId)
        {
            try
            {
                contributionId = COMService.FixIncomingString(contributionId);

                List<ContributionFile> contributionFiles;
                String description;
                // The description comes back as a path to an RTF file, and that is what LoadFile
                // reads.
                contributionService.DownloadContribution(contributionId, out description, out contributionFiles);

                // load description
                editor.GetTextBox().LoadFile(description);

                // load attachments
                editor.attachmentsListView.Items.Clear();
                String attachmentsDir = contributionService.GetWorkDir() + "\\attachments\\";
                foreach (ContributionFile contributionFile in contributionFiles)
                {
                    // Other file types, such as the description, share the list and are skipped
                    // here.
                    if (contributionFile.type != "ATTACHMENT")
                    {
                        continue;
                    }
                    Attachment attachment = new Attachment();
                    attachment.Name = contributionFile.name;
                    attachment.Size = contributionFile.size;
                    // Every listed file already exists on the server, so upload starts at 100 even
                    // with no local copy.
                    attachment.UploadPercentage = 100;
                    attachment.RemoteHash = contributionFile.hash;
                    String localFile = attachmentsDir + contributionFile.name;
                    // A name such as "..\\other.txt" resolves outside the attachments folder and
                    // is never adopted as a local file.
                    if (IsInsideDirectory(attachmentsDir, localFile) && File.Exists(localFile))
                    {
                        attachment.LocalFile = localFile;
                        attachment.DownloadPercentage = 100;
                        attachment.UploadPercentage = 100;
                        // Hashing the local copy lets the next save skip it when it matches
                        // RemoteHash.
                        attachment.UpdateLocalHash();
                    }
                    editor.attachmentsListView.Items.Add(attachment);
                }

                // Marks the loaded content as saved and clears editor.Dirty, so the loading itself
                // does not count as an edit.
                SetHasChangedSinceLastSave(false);
            }
            catch (Exception e)
            {
                Logger.Error("Error loading contribution.", e);
            }
        }

        public void SaveContributionAsync()
        {
            try
            {
                // Cleared before uploading so edits made during the upload register again; the
                // catch sets it back if the description fails.
                SetHasChangedSinceLastSave(false);

                // upload description
                String description = contributionService.GetWorkDir() + "\\description.rtf";
                SaveToLocalFile(description);
                // Started asynchronously; GetSaveContributionProgress reports when it has
                // finished.
                contributionService.UploadFileAsync(description, "description.rtf", "DESCRIPTION_RTF", null);
            }
            catch (Exception e)
            {
                hasChangedSinceLastSave = true;
                Logger.Error("Error uploading description.", e);
            }

            try
            {
                // upload attachments
                foreach (Attachment attachment in editor.attachmentsListView.Items)
                {
                    // Attachments with no local copy were never changed locally and have nothing
                    // to send.
                    if (attachment.LocalFile != null)
                    {
                        attachment.UpdateLocalHash();
                        // Only changed files are sent. UploadAttachmentProgress copies LocalHash
                        // into RemoteHash at 100%, so an unchanged file is skipped on the next
                        // save.
                        if (attachment.LocalHash != attachment.RemoteHash)
                        {
                            attachment.UploadPercentage = 0;
                            contributionService.UploadFileAsync(attachment.LocalFile, attachment.Name, "ATTACHMENT", UploadAttachmentProgress);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Error("Error uploading attachments.", e);
            }

            if (htmlConversion)
            {
                try
                {
                    UploadHtml();
                }
                catch (Exception e)
                {
                    Logger.Error("Error uploading HTML.", e);
                    // Unlike the other upload failures, an HTML failure is also shown to the user.
                    System.Windows.Forms.MessageBox.Show(e.Message);
                }
            }
        }

        public int GetSaveContributionProgress()
        {
            try
            {
                // Progress is all or nothing: 100 only when no upload is running, otherwise 0,
                // with no partial values.
                return contributionService.OngoingUploads == 0 ? 100 : 0;
            }
            catch (Exception e)
            {
                Logger.Error("Error checking progress.", e);
                return 0;
            }
        }

        public void Send(String message) { }

        public String Receive() { return null; }

        public void UploadHtml()
        {
            RtfHtmlService target = new RtfHtmlService();
            // The converter writes into "<workdir>\\html", and that folder is uploaded under the
            // relative name "html".
            target.WorkDir = contributionService.GetWorkDir() + "\\html";
            string htmlContent = target.Convert(editor.GetTextBox().Rtf);
            try
            {
                using (StreamWriter outputFile = new StreamWriter(target.WorkDir + "\\description.html"))
                {
                    outputFile.Write(htmlContent);
                }
            }
            catch (Exception e)
            {
                // A failed write is only logged, and the directory upload below still runs.
                Logger.Error("Error uploading HTML.", e);
            }
            contributionService.UploadDirectory("html", "DESCRIPTION_HTML", null);
        }

        public String GetPlainText()
        {
            return editor.GetPlainText();
        }

        public String GetRtfText()
        {
            return editor.GetTextBox().Rtf;
        }

        public void SetRtfText(String rtfText)
        {
            editor.GetTextBox().Rtf = rtfText;
        }

        private static bool IsInsideDirectory(String baseDir, String path)
        {
            try
            {
                String fullBase = Path.GetFullPath(baseDir);
                // The trailing separator stops a sibling such as "attachments2" from matching the
                // prefix "attachments".
                if (!fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    fullBase += Path.DirectorySeparatorChar;
                }
                String fullPath = Path.GetFullPath(path);
                // The match ignores case, as Windows paths do. Invalid paths make GetFullPath
                // throw, which returns false below.
                return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first attachment whose LocalFile is exactly equal (case-sensitive) to the
        /// path, or null.
        /// </summary>
        private Attachment GetAttachmentByLocalFile(String localFile)
        {
            foreach (Attachment attachment in editor.attachmentsListView.Items)
            {
                if (attachment.LocalFile == localFile)
                {
                    return attachment;
                }
            }
            return null;
        }

        public void DownloadAttachmentProgress(String localFile, int progress)
        {
            Attachment attachment = GetAttachmentByLocalFile(localFile);
            if (attachment != null)
            {
                attachment.DownloadPercentage = progress;
                // A finished download makes the local copy identical to the server's, so the hash
                // is copied rather than recomputed. Progress for unknown paths is ignored.
                if (progress == 100)
                {
                    attachment.LocalHash = attachment.RemoteHash;
                }
            }
        }

        public void UploadAttachmentProgress(String localFile, int progress)
        {
            Attachment attachment = GetAttachmentByLocalFile(localFile);
            if (attachment != null)
            {
                attachment.UploadPercentage = progress;
                if (progress == 100)
                {
                    // After a finished upload the server holds the local version, so the next save
                    // sees matching hashes.
                    attachment.RemoteHash = attachment.LocalHash;
                }
            }
        }

        // ----------
        // U t i l s
        // ---------------------------------------
        public void PasteFromFile(String path, String format)
        {
            path = COMService.FixIncomingString(path);
            format = COMService.FixIncomingString(format);

            try
            {
                if (!File.Exists(path))
                {
                    throw new FileNotFoundException("Could not find " + path);
                }
                // The format check is case-sensitive: only exactly "RTF" loads rich text, and
                // anything else is read as plain text. Either way the whole editor content is
                // replaced.
                if (format == "RTF")
                {
                    editor.GetTextBox().LoadFile(path);
                }
                else
                {
                    editor.GetTextBox().LoadFile(path, RichTextBoxStreamType.PlainText);
                }
                // The temporary file is deleted only after a successful load; on failure it stays
                // and the error is logged.
                File.Delete(path);
            }
            catch (Exception e)
            {
                Logger.Error("Error pasting text from temp file", e);
            }
        }

        public void PasteFromClipboard()
        {
            editor.GetTextBox().Paste();
        }

        public int GetMaxCharacters()
        {
            return editor.GetTextBox().MaxLength;
        }

        public void SetMaxCharacters(int maxCharacters)
        {
            editor.GetTextBox().MaxLength = maxCharacters;
        }

        public void DeleteContributionWorkDir()
        {
            String dir = contributionService.GetWorkDir();
            if (Directory.Exists(dir))
            {
                Directory.Delete(dir, true);
            }
        }

        public void Alert(String message)
        {
            message = COMService.FixIncomingString(message);
            System.Windows.MessageBox.Show(message, "Contribution", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk);
        }

        public bool Confirm(String message)
        {
            message = COMService.FixIncomingString(message);
            System.Windows.MessageBoxResult result = System.Windows.MessageBox.Show(message, "Contribution", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Exclamation);
            // Only Yes counts as confirmation.
            return result == System.Windows.MessageBoxResult.Yes;
        }

        public bool IsEmpty()
        {
            return this.editor.GetTextBox().Text == "";
        }

        public bool HasConnected()
        {
            return this.contributionService.HasConnected;
        }

        public void DoHtmlConversion(bool htmlConversion)
        {
            this.htmlConversion = htmlConversion;
        }

        public void AddAttachment(String path)
        {
            try
            {
                path = COMService.FixIncomingString(path);

                if (editor.attachmentsListView.Items.Count == 0)
                {
                    // Sized only when the list was empty, so the attachments row appears with the
                    // first attachment. A failure here is logged separately so the file is still
                    // attached.
                    editor.grid.RowDefinitions[3].Height = (System.Windows.GridLength)(new System.Windows.GridLengthConverter().ConvertFromString("100"));
                }
            }
            catch (Exception e)
            {
                Logger.Error("Error setting height of attachments list view.", e);
            }

            try
            {
                editor.AddAttachments(new string[] { path });
            }
            catch (Exception e)
            {
                Logger.Error("Error attaching file, path: \"" + path + "\".", e);
            }
        }

        public String LoadFileAndBase64Encode(String path)
        {
            try
            {
                path = COMService.FixIncomingString(path);

                var base64Transform = new System.Security.Cryptography.ToBase64Transform();

                using (var inputFileStream = File.OpenRead(path))
                using (var memoryStream = new MemoryStream())
                using (var base64EncodingStream = new System.Security.Cryptography.CryptoStream(memoryStream, base64Transform, System.Security.Cryptography.CryptoStreamMode.Write))
                {
                    byte[] buffer = new byte[4096];
                    int bytesRead;
                    while ((bytesRead = inputFileStream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        // Bytes are encoded in 4096-byte chunks, so large files never have to sit
                        // in memory unencoded.
                        base64EncodingStream.Write(buffer, 0, bytesRead);
                    }
                    // Flushing emits the last partial group with padding; a 5-byte file gives 8
                    // characters ending in one '='.
                    base64EncodingStream.FlushFinalBlock();
                    // Base64 output is pure ASCII. The buffer is read before the streams are
                    // disposed, and failures return null after logging.
                    return Encoding.ASCII.GetString(memoryStream.ToArray());
                }
            }
            catch (Exception e)
            {
                Logger.Error("Error loading file, path: \"" + path + "\".", e);
                return null;
            }
        }
    }
}
