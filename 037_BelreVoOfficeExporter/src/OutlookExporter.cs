/*
 * Puts files, images and HTML text into Outlook mail items through COM. Each public method cleans
 * its inputs, resolves the export mode, gets a running Outlook or starts one, and takes a mail
 * item: the open one in Embed mode, otherwise a new one. It shows the item, adds the content, and
 * in SaveAs mode closes it with a save. EmbedFileFromStream and ExportImage first write their
 * base64 data to a temporary file, because both the attachment path and Word's picture insertion
 * read from disk. Each finally block releases the mail item's COM reference. Where the method
 * allows it, the finally block also quits an Outlook instance that this code launched itself.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.ApplicationExporter;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Outlook;
using Microsoft.Office.Interop.Outlook;
using Microsoft.Office.Interop.Word;
using InspectorEx = Microsoft.Office.Interop.Outlook.Inspector;
using Document = Microsoft.Office.Interop.Word.Document;
using Application = Microsoft.Office.Interop.Word.Application;
using Selection = Microsoft.Office.Interop.Word.Selection;
using Exception = System.Exception;
using Mode = BelreVo.Utilities.Atlas.Exporting.Mode;
using TextFormat = BelreVo.Utilities.Atlas.Exporting.TextFormat;

namespace BelreVo.OfficeExporter
{
    /// <summary>
    ///     Application exporter for Microsoft Outlook.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), ComVisible(true), Guid("B22A81E2-BD80-4766-9D7E-BEA5C42B4F4D"),
     ProgId("BelreVo.OutlookExporter")]
    public class OutlookExporter : IApplicationExporter
    {
        /// <summary>
        ///     Embed a file's contents to Outlook mail item.
        /// </summary>
        /// <param name="filePath"> The full path of the file to embed.</param>
        /// <param name="exportMode"> Export mode from <see cref="Mode" />.</param>
        /// <param name="emailTitle"> Optional: Subject used for no Display modes.</param>
        public void EmbedFile(string filePath, string exportMode, string emailTitle)
        {
            // All three inputs go through the shared sanitizer first, so the mode check and the
            // subject test work on the cleaned values.
            filePath = Exporting.SanitizeInput(filePath);
            exportMode = Exporting.SanitizeInput(exportMode);
            emailTitle = Exporting.SanitizeInput(emailTitle);

            var mode = Exporting.CheckValidMode(exportMode);
            // Outlook is fetched outside the try, so a null result throws before the finally
            // block, which dereferences outlook without a null check.
            var outlook = GetOutlookApplication();
            if (outlook == null)
            {
                throw new ApplicationExporterException("Failed to get or create Outlook Application process");
            }
            // Starts false so that a throw before AddAttachment counts as a failure. The finally
            // block then quits an Outlook that this call launched.
            var attachementAdded = false;
            _MailItem mailItem = null;
            try
            {
                // Embed mode reuses the open mail item. Link and SaveAs always get a newly created
                // one.
                mailItem = GetMailItem(outlook, mode);
                if (mailItem == null)
                {
                    throw new ApplicationExporterException("Failed to get or create new mail item");
                }
                // The item is shown in every mode, including SaveAs, where it is closed again once
                // the attachment is in.
                mailItem.Display(Type.Missing);
                // An empty title leaves the current subject as it is, which matters when Embed
                // mode reuses a mail the user is already writing.
                if (!string.IsNullOrEmpty(emailTitle))
                {
                    mailItem.Subject = emailTitle;
                }
                attachementAdded = outlook.AddAttachment(filePath, mailItem);

                if (!attachementAdded)
                {
                    // Link and SaveAs items were created by this call, so they are thrown away on
                    // failure. In Embed mode the item stays open, since it may be the user's own
                    // mail.
                    if (Mode.SaveAs.Equals(mode) || Mode.Link.Equals(mode))
                    {
                        mailItem.Close(OlInspectorClose.olDiscard);
                    }
                    Log.Error("Failed to add attachment to mailItem");
                    throw new ApplicationExporterException("Failed to add attachment to mailItem.");
                }

                if (Mode.SaveAs.Equals(mode))
                {
                    // SaveAs closes the inspector and keeps the item. Link and Embed leave the
                    // mail open for the user to finish.
                    mailItem.Close(OlInspectorClose.olSave);
                }
            }
            finally
            {
                // The mail reference is released in every outcome. Outlook is quit only if this
                // code launched it and either the mode is SaveAs or the attachment failed.
                // Example: Link mode with a successful attachment keeps a launched Outlook running
                // with the draft shown.
                if (mailItem != null && Marshal.IsComObject(mailItem))
                {
                    Marshal.ReleaseComObject(mailItem);
                }
                if (outlook.LaunchedProgrammatically && (Mode.SaveAs.Equals(mode) || !attachementAdded))
                {
                    outlook.Quit();
                }
            }
        }

        /// <summary>
        ///     Embed stream as file content into Outlook mail item.
        /// </summary>
        /// <param name="fileContent"> The file's content as base64 string.</param>
        /// <param name="fileExtension">The file's extension.</param>
        /// <param name="exportMode"> Export mode from <see cref="Mode" />.</param>
        /// <param name="emailTitle"> Optional: Subject used for no Display modes.</param>
        public void EmbedFileFromStream(string fileContent, string fileExtension, string exportMode, string emailTitle)
        {
            fileContent = Exporting.SanitizeInput(fileContent);
            fileExtension = Exporting.SanitizeInput(fileExtension);

            // Only the content and extension are sanitized here, because EmbedFile sanitizes the
            // mode and title itself. Empty content throws before any temporary path is requested.
            if (String.IsNullOrEmpty(fileContent))
            {
                throw new ApplicationExporterException("File content is empty or null.");
            }

            // The caller's extension is passed to the temporary path helper along with a fixed
            // prefix, and the file written there is what EmbedFile attaches.
            var tempFileToSave = Exporting.GetTemporaryFilePath("EmbedFileTemp", fileExtension);
            try
            {
                var fileBytes = Convert.FromBase64String(fileContent);
                File.WriteAllBytes(tempFileToSave, fileBytes);
                // Both bad base64 (a FormatException from the decode) and any failure inside
                // EmbedFile land in the catch below.
                EmbedFile(tempFileToSave, exportMode, emailTitle);
            }
            catch (Exception ex)
            {
                // Every failure is logged with its original exception and then rethrown as one
                // generic ApplicationExporterException, so the details appear only in the log.
                Log.Error("An exception has been caught in EmbedFileFromStream", ex);
                throw new ApplicationExporterException("Cannot embed given stream in mail item.");
            }
            finally
            {
                // The temporary file is removed in every outcome, after EmbedFile has finished
                // with it.
                Exporting.DeleteTempFile(tempFileToSave);
            }
        }

        /// <summary>
        ///     Export text as mail item body.
        /// </summary>
        /// <param name="text">Text to export.</param>
        /// <param name="exportMode">Export mode from <see cref="Mode" />.</param>
        /// <param name="textFormat">Text format from <see cref="Exporting.TextFormat" />.</param>
        /// <param name="emailTitle">Subject used for no Display modes.</param>
        public void ExportText(string text, string exportMode, string textFormat, string emailTitle)
        {
            text = Exporting.SanitizeInput(text);
            exportMode = Exporting.SanitizeInput(exportMode);
            textFormat = Exporting.SanitizeInput(textFormat);
            emailTitle = Exporting.SanitizeInput(emailTitle);

            var mode = Exporting.CheckValidMode(exportMode);
            var format = Exporting.CheckValidFormat(textFormat);
            // Only Link mode with HTML format is accepted. For example, Embed with HTML, or Link
            // with any other format, throws NotImplementedException before Outlook is contacted.
            if (!Mode.Link.Equals(mode) || !TextFormat.HTML.Equals(format))
            {
                throw new NotImplementedException("Functionality not supported for exportMode: " + exportMode +
                                                  " and textFormat: " + textFormat);
            }
            var outlook = GetOutlookApplication();
            if (outlook == null)
            {
                throw new ApplicationExporterException("Failed to get or create Outlook Application process");
            }
            _MailItem mailItem = null;
            try
            {
                mailItem = GetMailItem(outlook, mode);
                if (mailItem == null)
                {
                    throw new ApplicationExporterException("Failed to get or create new mail item");
                }
                mailItem.Display(Type.Missing);

                // Unlike the other methods, the subject is always set here, so an empty title
                // gives the new mail an empty subject.
                mailItem.Subject = emailTitle;
                // The HTML replaces the whole body, and the body format is then set to HTML to
                // match.
                mailItem.HTMLBody = text;
                mailItem.BodyFormat = OlBodyFormat.olFormatHTML;
            }
            finally
            {
                if (mailItem != null && Marshal.IsComObject(mailItem))
                {
                    Marshal.ReleaseComObject(mailItem);
                }
                if (Mode.SaveAs.Equals(mode) && outlook.LaunchedProgrammatically)
                {
                    outlook.Quit();
                }
            }
        }

        /// <summary>
        ///     Exports an image to Outlook.
        /// </summary>
        /// <param name="base64Image">Graphic as base 64 string.</param>
        /// <param name="exportMode">Export mode from <see cref="Mode" />.</param>
        /// <param name="emailTitle">Subject used for no Display modes.</param>
        public void ExportImage(string base64Image, string exportMode, string emailTitle)
        {
            base64Image = Exporting.SanitizeInput(base64Image);
            exportMode = Exporting.SanitizeInput(exportMode);
            emailTitle = Exporting.SanitizeInput(emailTitle);

            var mode = Exporting.CheckValidMode(exportMode);
            var isImageInserted = false;
            var filename = String.Empty;
            var outlook = GetOutlookApplication();
            if (outlook == null)
            {
                throw new ApplicationExporterException("Failed to get or create Outlook Application process");
            }
            _MailItem mailItem = null;
            try
            {
                // The temporary path is requested with an empty extension. An empty result is
                // treated as failure.
                filename = Exporting.GetTemporaryFilePath("BelreVoTempExportingImage", "");
                if (filename == String.Empty)
                {
                    throw new ApplicationExporterException("Failed to get temporary file name");
                }

                // The image is decoded to disk because InsertEmbeddedImage hands Word a file path,
                // not image data.
                if (!Exporting.SaveImageToDisk(base64Image, filename))
                {
                    throw new ApplicationExporterException("Failed to save image to temporary folder.");
                }

                mailItem = GetMailItem(outlook, mode);
                if (mailItem == null)
                {
                    Log.Error("Failed to get mailItem and proceed with exporting for mode: " + mode);
                    throw new ApplicationExporterException(
                        "Failed to get mailItem and proceed with exporting for mode: " + mode);
                }

                mailItem.Display(Type.Missing);

                if (!string.IsNullOrEmpty(emailTitle))
                {
                    mailItem.Subject = emailTitle;
                }

                // Insertion goes through Word's editor for the mail. A false result covers both a
                // missing Word editor and any exception during insertion.
                isImageInserted = InsertEmbeddedImage(mailItem, filename, mode);

                if (isImageInserted == false)
                {
                    // The same discard rule as in EmbedFile: only items this call created for Link
                    // or SaveAs are closed without saving.
                    if (Mode.SaveAs.Equals(mode) || Mode.Link.Equals(mode))
                    {
                        mailItem.Close(OlInspectorClose.olDiscard);
                    }
                    throw new ApplicationExporterException("Failed to insert embedded image to mail for mode: " + mode);
                }

                if (Mode.SaveAs.Equals(mode))
                {
                    mailItem.Close(OlInspectorClose.olSave);
                }
            }
            finally
            {
                if (mailItem != null && Marshal.IsComObject(mailItem))
                {
                    Marshal.ReleaseComObject(mailItem);
                }
                // isImageInserted stays false whenever an earlier step throws, so a launched
                // Outlook is quit after any failure.
                if (outlook.LaunchedProgrammatically && (Mode.SaveAs.Equals(mode) || !isImageInserted))
                {
                    outlook.Quit();
                }
                // Runs last, after the picture is in the mail and the item is released. It also
                // runs when an earlier step threw, in which case filename may still be the initial
                // empty string.
                Exporting.DeleteTempFile(filename);
            }
        }

        /// <summary>
        ///     Return an Outlook instance.
        /// </summary>
        /// <returns>Outlook application instance.</returns>
        private static OutlookApplication GetOutlookApplication()
        {
            // A running Outlook is returned as it is. Only a newly started instance goes through
            // the MAPI logon below.
            var outlookApp = OutlookApplication.GetActiveApplication();
            if (outlookApp != null)
            {
                return outlookApp;
            }
            try
            {
                outlookApp = OutlookApplication.StartNewOutlookInstance();
                // The logon leaves the profile and password empty and passes Type.Missing for the
                // show-dialog and new-session arguments, so Outlook's defaults apply. If starting
                // or logging on fails, the error is logged and null is returned.
                outlookApp.GetNamespace("MAPI").Logon("", "", Type.Missing, Type.Missing);
                return outlookApp;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to create Outlook Application COM object", ex);
                return null;
            }
        }

        /// <summary>
        ///     Return an Outlook's MailItem instance.
        /// </summary>
        /// <returns>Outlook's MailItem instance.</returns>
        private static _MailItem GetMailItem(OutlookApplication outlook, Mode mode)
        {
            // Only Embed mode looks for an open mail. If none is open, or the mode is anything
            // else, the ?? falls back to creating a new item.
            _MailItem mailItem = null;

            if (mode == Mode.Embed)
            {
                mailItem = outlook.ActiveMailItem();
            }

            return mailItem ?? outlook.CreateMailItem();
        }

        /// <summary>
        ///     Inserts an embedded image at cursor location in outlook mail.
        /// </summary>
        /// <param name="mailItem"> The mail item.</param>
        /// <param name="fullFileName"> The file name.</param>
        private bool InsertEmbeddedImage(_MailItem mailItem, string fullFileName, Mode mode)
        {
            InspectorEx inspector = null;
            Document wordDoc = null;
            Application word = null;
            Selection wordSel = null;
            Range wordRng = null;
            InlineShapes wordInLnShape = null;
            try
            {
                // A Word document is available only when the inspector reports Word mail and its
                // editor type is Word. Otherwise wordDoc stays null and the method returns false.
                inspector = mailItem.GetInspector;
                if (inspector.IsWordMail() && inspector.EditorType == OlEditorType.olEditorWord)
                {
                    wordDoc = inspector.WordEditor;
                }
                if (wordDoc == null)
                {
                    Log.Warn("Failed to get word editor and insert image to mail.");
                    return false;
                }
                // Embed puts the picture at the user's current cursor position. Link and SaveAs
                // put it at the start of the document through an empty range at position 0.
                if (Mode.Embed.Equals(mode))
                {
                    word = wordDoc.Application;
                    wordSel = word.Selection;
                    wordInLnShape = wordSel.InlineShapes;
                    // AddPicture is called with LinkToFile false and SaveWithDocument true, so the
                    // picture data is stored in the mail. This is why the caller can delete the
                    // temporary file afterwards.
                    wordInLnShape.AddPicture(fullFileName, false, true);
                }
                else if (Mode.Link.Equals(mode) || Mode.SaveAs.Equals(mode))
                {
                    wordRng = wordDoc.Range(0, 0);
                    wordInLnShape = wordRng.InlineShapes;
                    wordInLnShape.AddPicture(fullFileName, false, true);
                }
                else
                {
                    Log.Warn("Cannot insert image " + fullFileName + " to mail as the export mode " +
                             mode + " is invalid.");
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // The exception is logged and not rethrown. Control then reaches the final return
                // false.
                Log.Error("Failed to insert embedded image:", ex);
            }
            finally
            {
                // Every Word and Outlook COM object obtained above is released here in every
                // outcome. Ones never assigned are still null and are skipped.
                if (wordInLnShape != null && Marshal.IsComObject(wordInLnShape))
                {
                    Marshal.ReleaseComObject(wordInLnShape);
                }
                if (wordSel != null && Marshal.IsComObject(wordSel))
                {
                    Marshal.ReleaseComObject(wordSel);
                }
                if (word != null && Marshal.IsComObject(word))
                {
                    Marshal.ReleaseComObject(word);
                }
                if (wordRng != null && Marshal.IsComObject(wordRng))
                {
                    Marshal.ReleaseComObject(wordRng);
                }
                if (wordDoc != null && Marshal.IsComObject(wordDoc))
                {
                    Marshal.ReleaseComObject(wordDoc);
                }
                if (inspector != null && Marshal.IsComObject(inspector))
                {
                    Marshal.ReleaseComObject(inspector);
                }
            }
            return false;
        }
    }
}
