using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using BelreVo.Utilities.Atlas;
using HtmlAgilityPack;
using Microsoft.Office.Interop.Outlook;
using Microsoft.Office.Interop.Word;
using Exception = System.Exception;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Provides an object wrapper around the Outlook mail item.
    /// </summary>
    public abstract class OutlookItem : OutlookObj
    {
        /// <summary>
        /// Size of loading buffer while tranforming stream in byte array
        /// </summary>
        private const int TransformBufferSize = 4096;

        /// <summary>
        /// Current counter value for cache ID creation.
        /// </summary>
        private static int _cacheCounter;

        /// <summary>
        /// Gets a list of header elements of the mail.
        /// </summary>
        /// <value>The headers.</value>

        public abstract Dictionary<string, object> Headers { get; }

        /// <summary>
        /// Get Title
        /// </summary>
        public string Title => OutlookModelObject.Subject;

        /// <summary>
        /// Gets whether item has been modified since last save.
        /// </summary>
        public bool IsModified
        {
            get
            {
                // A missing model object counts as unmodified instead of throwing.
                if (OutlookModelObject == null)
                {
                    return false;
                }

                Type modelType = OutlookModelObject.GetType();
                // The item's modified state is read by dispatch ID through late binding rather
                // than a typed property; a COM failure is logged and reported as not modified.
                string dispName = string.Format("[DispID={0}]", 61476);
                bool modified = false;
                try
                {
                    modified = (bool)modelType.InvokeMember(
                        dispName,
                        BindingFlags.GetProperty | BindingFlags.InvokeMethod,
                        null,
                        OutlookModelObject,
                        null);
                }
                catch (COMException ex)
                {
                    OfficeLogger.Error(ex);
                }
                return modified;
            }
        }

        /// <summary>
        /// Gets the text content of the mail.
        /// </summary>
        /// <value>The content.</value>
        public abstract string PlainTextContent { get; }

        /// <summary>
        /// Gets the html text content of the mail.
        /// </summary>
        /// <value>The content</value>
        public abstract string HyperTextContent { get; }

        /// <summary>
        /// Gets HTMLContent.
        /// </summary>
        public OutlookHtmlContent HTMLContent
        {
            get
            {
                // Stays null when saving or parsing fails, so callers must handle a null result.
                OutlookHtmlContent content = null;
                Inspector insp = null;
                Document wordEditor = null;
                try
                {
                    insp = OutlookModelObject.GetInspector;
                    wordEditor = (Document)insp.WordEditor;

                    // Save html content to a temporary file
                    string tmpPath = Exporting.GetTemporaryFilePath("html", "tmp");
                    wordEditor.SaveAs(tmpPath, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatHTML);

                    // Parse the html document to find the images it references
                    string imagesFolderPath = null;
                    Dictionary<string, string> tagImagePath = new Dictionary<string, string>();
                    HtmlDocument htmlDoc = new HtmlDocument();
                    htmlDoc.Load(tmpPath);
                    foreach (var img in htmlDoc.DocumentNode.Descendants("img"))
                    {
                        var src = img.GetAttributeValue("src", null);
                        if (!string.IsNullOrEmpty(src))
                        {
                            // The src is relative to the saved HTML file, so forward slashes
                            // become backslashes and the path is joined to the temp file's folder;
                            // an src of "a_files/image001.png" next to "C:\Temp\x.tmp" gives
                            // "C:\Temp\a_files\image001.png".
                            string imagePath = Path.GetDirectoryName(tmpPath) + "\\" + src.Replace("/", "\\");
                            if (File.Exists(imagePath))
                            {
                                // The folder of the first existing image is taken as the images
                                // folder for the whole document.
                                if (imagesFolderPath == null)
                                {
                                    imagesFolderPath = Path.GetDirectoryName(imagePath);
                                }

                                // A picture referenced by several img tags is mapped once; later
                                // duplicates keep the first path.
                                if (!tagImagePath.ContainsKey(src))
                                {
                                    tagImagePath.Add(src, imagePath);
                                }
                                // The rewritten src carries the extension with its leading dot and
                                // the relative path, not encoded image bytes; "image001.png"
                                // yields "data: image/.png; base64,image001.png".
                                var sb = new StringBuilder("data: image/");
                                sb.Append(Path.GetExtension(src));
                                sb.Append("; base64,");
                                sb.Append(src);
                                img.SetAttributeValue("src", sb.ToString());
                            }
                        }
                    }
                    // With no image found on disk, the folder is derived from the temp file name;
                    // "C:\Temp\x.tmp" gives "C:\Temp\x_files".
                    if (null == imagesFolderPath)
                    {
                        // ignore following case:
                        // htm is able to exists before Folder_files, we take "fileName_files" as its images folder in building process,
                        // or we should check the images existance of paths from htm one by one.
                        imagesFolderPath = Path.GetDirectoryName(tmpPath) + "\\" + Path.GetFileNameWithoutExtension(tmpPath) + "_files";
                    }
                    // Interlocked keeps cache IDs distinct when several threads read HTMLContent
                    // at once; the first call yields "1", the next "2".
                    int counter = System.Threading.Interlocked.Increment(ref _cacheCounter);
                    content = new OutlookHtmlContent
                    {
                        Text = htmlDoc.DocumentNode.OuterHtml,
                        CacheID = counter.ToString(),
                        Cache = new OutlookHtmlCache
                        {
                            FilePath = tmpPath,
                            FolderPath = imagesFolderPath,
                            MatchingTagImagePath = tagImagePath
                        }
                    };
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Failed to retrieve HTML content: ", ex);
                }
                finally
                {
                    // The Word document and the inspector are released in finally so COM
                    // references are freed even when the save or parse throws.
                    if (wordEditor != null)
                    {
                        OfficeApplication.ReleaseComObject(wordEditor);
                    }

                    if (insp != null)
                    {
                        OfficeApplication.ReleaseComObject(insp);
                    }
                }
                return content;
            }
        }

        /// <summary>
        /// Gets OutlookEntity around the sender of the email.
        /// </summary>
        public OutlookEntity Sender
        {
            get
            {
                OutlookEntity outlookEntity = null;
                PropertyAccessor propertyAccessor = null; // kept outside the try block so it can be released in finally
                Recipient recipient = null; // kept outside the try block so it can be released in finally
                try
                {
                    // Represents the OLE ProperyAccess object (http://msdn.microsoft.com/en-us/library/ee159045.aspx)
                    propertyAccessor = OutlookModelObject.PropertyAccessor;

                    // The sender address is read as an 8-bit string MAPI property and resolved
                    // through the session into a recipient.
                    var emailAddr = MapiProperty.GetPropertyTagName(MapiPropertyTag.PR_SENDER_EMAIL_ADDRESS, MapiPropertyType.PT_STRING8);
                    string senderAddr = propertyAccessor.GetProperty(emailAddr);
                    recipient = OutlookModelObject.Application.Session.CreateRecipient(senderAddr);

                    // Without a resolved recipient the property returns null; failures are logged
                    // and also yield null.
                    if (recipient != null)
                    {
                        outlookEntity = OutlookModelTypeFactory.CreateOutlookEntity(recipient, false);
                    }
                }
                catch (System.Exception ex)
                {
                    OfficeLogger.Error(ex);
                }
                finally
                {
                    // The recipient is released before the property accessor; both may be null if
                    // the lookup failed early.
                    if (recipient != null)
                    {
                        OfficeApplication.ReleaseComObject(recipient);
                    }

                    if (propertyAccessor != null)
                    {
                        OfficeApplication.ReleaseComObject(propertyAccessor);
                    }
                }
                return outlookEntity;
            }
        }

        protected OutlookItem(OutlookObjKey key) : base(key)
        {
        }

        /// <summary>
        /// Transform stream content to Base64ed string
        /// </summary>
        /// <param name="tmpFileStream">File content</param>
        /// <returns></returns>
        public static string Base64FileTransformer(FileStream tmpFileStream)
        {
            string output = null;
            // Bytes are streamed through a Base64 transform in 4096-byte chunks, so the whole file
            // is never held as raw bytes.
            using (ICryptoTransform base64Trans = new ToBase64Transform())
            using (MemoryStream stringStream = new MemoryStream())
            using (CryptoStream cryptoStream = new CryptoStream(stringStream, base64Trans, CryptoStreamMode.Write))
            {
                byte[] buffer = new byte[TransformBufferSize];
                int count;
                while ((count = tmpFileStream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    cryptoStream.Write(buffer, 0, count);
                }
                // FlushFinalBlock must come before reading the memory stream, otherwise the last
                // partial block and its padding are lost.
                cryptoStream.FlushFinalBlock(); // Retrieves the base64-encoded output.
                // Base64 output is pure ASCII, so this decoding is lossless.
                output = Encoding.ASCII.GetString(stringStream.ToArray()); // Retrieves out input parameter content.
            }
            return output;
        }

        /// <summary>
        /// Transform stream content to original context
        /// </summary>
        /// <param name="tmpFileStream">File content</param>
        /// <returns></returns>
        public static string PlainFileTransformer(FileStream tmpFileStream)
        {
            string output = null;
            using (MemoryStream stringStream = new MemoryStream())
            {
                byte[] buffer = new byte[TransformBufferSize];
                int count;
                while ((count = tmpFileStream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    stringStream.Write(buffer, 0, count);
                }
                // Bytes are decoded as ASCII, so any byte above 127 becomes '?'; only 7-bit text
                // comes back unchanged.
                output = Encoding.ASCII.GetString(stringStream.ToArray()); // Retrieves out input parameter content.
            }
            return output;
        }

        /// <summary>
        /// Transform byte array to Base64ed string
        /// </summary>
        /// <param name="rawData">Attachment content</param>
        /// <returns></returns>
        public static string Base64ByteArrayTransformer(byte[] rawData)
        {
            string output;
            using (ICryptoTransform base64Trans = new ToBase64Transform())
            using (MemoryStream stringStream = new MemoryStream())
            using (CryptoStream cryptoStream = new CryptoStream(stringStream, base64Trans, CryptoStreamMode.Write))
            {
                // The whole array is written in one call; a null array throws here.
                cryptoStream.Write(rawData, 0, rawData.Length);

                cryptoStream.FlushFinalBlock(); // Retrieves the base64-encoded output.
                output = Encoding.ASCII.GetString(stringStream.ToArray()); 
            }
            return output;
        }

        private static string FetchAttachmentContents(Attachment oomAttachment, Func<FileStream, string> attachmentTransformFunc = null)
        {
            string filecontent = null;
            if (attachmentTransformFunc == null)
            {
                // Base64 is the default transform when the caller passes none.
                attachmentTransformFunc = Base64FileTransformer;                
            }

            string tempFileFullName = GetTempFileName();
            // Without a temp file name there is nowhere to save the attachment, so null is
            // returned.
            if (String.IsNullOrEmpty(tempFileFullName))
            {
                return null;
            }

            try
            {
                oomAttachment.SaveAsFile(tempFileFullName);

                using (var tmpFileStream = File.OpenRead(tempFileFullName))
                {
                    filecontent = attachmentTransformFunc(tmpFileStream);
                }

                // The read-only flag is cleared first because File.Delete throws on read-only
                // files.
                if (File.Exists(tempFileFullName))
                {
                    FileAttributes attributes = File.GetAttributes(tempFileFullName);
                    if (attributes.HasFlag(FileAttributes.ReadOnly))
                    {
                        attributes = attributes & ~FileAttributes.ReadOnly;
                        File.SetAttributes(tempFileFullName, attributes);
                    }
                    File.Delete(tempFileFullName);
                }
            }
            catch (Exception ex)
            {
                // Looks like error: 0x80004005 E_FAIL (Attempting to do something illegal.) notifies about invalid attachment file name,
                // Error code: 0x80004005 is regular COM error. It might mean incumbent issues, e.g. invalid filename or filepath,
                // not enough permissions, etc.
                // Let's use AttachDataBinary instead.
                if (ex.HResult == -2147467259)
                {
                    filecontent = FetchAttachmentContentsUsingAttachDataBinaryProperty(oomAttachment);
                }
                else
                {
                    OfficeLogger.Error(ex);
                }
            }
            return filecontent;
        }

        private static string FetchAttachmentContentsUsingAttachDataBinaryProperty(Attachment oomAttachment)
        {
            string attachmentStringData = null;
            PropertyAccessor attachmentPropertyAccessor = null; // kept outside the try block so it can be released in finally
            try
            {
                // Reference: 
                // http://msdn.microsoft.com/en-us/library/office/ff869632.aspx
                string attachDataBinProp = MapiProperty.GetPropertyTagName(
                    MapiPropertyTag.PR_ATTACH_DATA_BIN, MapiPropertyType.PT_BINARY);

                // Represents the OLE ProperyAccess object (http://msdn.microsoft.com/en-us/library/ee159045.aspx)
                attachmentPropertyAccessor = oomAttachment.PropertyAccessor;

                // The binary property comes back as a byte array and is always Base64-encoded
                // here, whatever transform the caller asked for.
                attachmentStringData = OutlookItem.Base64ByteArrayTransformer(
                    attachmentPropertyAccessor.GetProperty(attachDataBinProp)); // as byte[]
            }
            catch (System.Exception ex)
            {                
                OfficeLogger.Error(ex);
            }
            finally
            {
                // The accessor is released in finally so the COM reference is freed even when
                // reading the property fails.
                if (attachmentPropertyAccessor != null)
                {
                    OfficeApplication.ReleaseComObject(attachmentPropertyAccessor);
                }
            }
            return attachmentStringData;
        }

        public void AddAttachment(OutlookAttachment attachment)
        {
            // The position argument is 0 for hidden attachments and 1 otherwise.
            OutlookModelObject.Attachments.Add(attachment.FileName, OlAttachmentType.olByValue, attachment.IsHidden ? 0 : 1, attachment.DisplayName);
        }

        private static string GetAttachmentContentIdProperty(Attachment oomAttachment)
        {
            // 0x3712001F or 0x3712001E : PR_ATTACH_CONTENT_ID
            string contentId = OutlookModelTypeFactory.GetAttachmentProperty<string>(oomAttachment,
                MapiPropertyTag.PR_ATTACH_CONTENT_ID, MapiPropertyType.PT_UNICODE);
            // The Unicode form is tried first; the 8-bit form is the fallback when it is missing
            // or empty.
            if (String.IsNullOrEmpty(contentId))
            {
                contentId = OutlookModelTypeFactory.GetAttachmentProperty<string>(oomAttachment,
                    MapiPropertyTag.PR_ATTACH_CONTENT_ID, MapiPropertyType.PT_STRING8);
            }
            return contentId;
        }

        private static string GetAttachmentContentLocationProperty(Attachment oomAttachment)
        {
            // 0x3713001F : PR_ATTACH_CONTENT_LOCATION
            string contentLocation = OutlookModelTypeFactory.GetAttachmentProperty<string>(oomAttachment,
                MapiPropertyTag.PR_ATTACH_CONTENT_LOCATION, MapiPropertyType.PT_UNICODE);
            // Same Unicode-then-8-bit fallback as for the content ID.
            if (String.IsNullOrEmpty(contentLocation))
            {
                // 0x3713001E : PR_ATTACH_CONTENT_LOCATION
                contentLocation = OutlookModelTypeFactory.GetAttachmentProperty<string>(oomAttachment,
                    MapiPropertyTag.PR_ATTACH_CONTENT_LOCATION, MapiPropertyType.PT_STRING8);
            }
            return contentLocation;
        }

        private static int? GetAttachmentFlagsProperty(Attachment oomAttachment)
        {
            // 0x37140003 : PR_ATTACH_FLAGS
            return OutlookModelTypeFactory.GetAttachmentProperty<int?>(oomAttachment,
                MapiPropertyTag.PR_ATTACH_FLAGS, MapiPropertyType.PT_LONG);
        }

        /// <summary>
        /// Check if attachment is a html embed attachment.
        /// </summary>
        /// <param name="oomAttachment"></param>
        /// <returns>Return true if it's a html emebed attachment, false otherwise.</returns>
        public static bool IsHtmlEmbededAttachment (Attachment oomAttachment)
        {
            try
            {
                /**                
                To distinguish between attachments and inline-rendered objects return the value of the Attachment object's 
                PR_ATTACHMENT_FLAGS property. A value of 4 denotes inline display.
                Reference: https://msdn.microsoft.com/en-us/library/office/ff868955.aspx
                 */
                if (oomAttachment.Type != OlAttachmentType.olByValue)
                {
                    // Attachment which in html preview is OLE, it cannot be embed.
                    return false;
                }

                var contentId = OutlookItem.GetAttachmentContentIdProperty(oomAttachment);
                var contentLocation = OutlookItem.GetAttachmentContentLocationProperty(oomAttachment);
                // As defined in [MS-OXCMSG] section 2.2.4, the flag is used to determine:
                // The presentation and processing of the attachment.
                // RWD: Attachment Processing. A bit from a long (PT_LONG) data type. Unsupported bits MUST be ignored. 
                // If the attachment is an embedded message then this bit MUST be ignored. A sender SHOULD set this bit. A receiver MUST ignore this bit. If this bit is set, the attachment is an articulated embedded object and MUST have PidTagAttachTag property, as specified in [MS-OXOCNTC] section 2.2.1.5, on the attachment. 
                // The presentation and processing of the attachment are described using a bit mask. A setting of 1 for a particular bit MUST have the following meaning:  0x00000001 MUST be ignored. 0x00000002 When read by a message client, this flag causes hiding of an inline attachment. It MUST be ignored when read by a messaging server. 0x00000004 When set for an attachment object, this bit denotes that the attachment is an embedded Component object or message. 0x00000008 RenderedInBody. 
                // Reference: https://msdn.microsoft.com/en-us/library/ee200345(v=exchg.80).aspx
                var flags = OutlookItem.GetAttachmentFlagsProperty(oomAttachment);
                // An attachment counts as embedded only when it has a content ID or location and
                // its flags equal exactly 4; other bits set alongside 4 fail this test.
                if (!String.IsNullOrEmpty(contentId) || !String.IsNullOrEmpty(contentLocation))
                {
                    if (flags != null && flags.Value == 0x00000004)
                    {                        
                        return true;
                    }
                }
                return false;
            }
            catch (Exception e)
            {
                // A property read failure is logged and the attachment is treated as not embedded,
                // so it stays fetchable.
                OfficeLogger.Error(e);
            }
            return false;
        }

        /// <summary>
        /// Check if attachment can be fetched.
        ///  1. Not OLE & EmbedMessage
        /// </summary>
        /// <param name="oomAttachment">MS Outlook attachment.</param>
        /// <returns>Return true if attachment is supported, false otherwise.</returns>
        public static bool IsSupportedAttachment (Attachment oomAttachment)
        {
            // OLE attachments and inline HTML images are excluded, so fetch-by-name and
            // fetch-by-index never return them.
            if (oomAttachment.Type == OlAttachmentType.olOLE)
            {
                // OlAttachmentType.olOLE actually means embeded attachment.
                // which is not our current target.
                return false;
            }
            
            // Check rendered html embeded attachment.
            if (OutlookItem.IsHtmlEmbededAttachment(oomAttachment) == true)
            {                                
                return false;
            }
            return true;
        }

        /// <summary>
        /// Gets attachment content by filename.
        /// </summary>
        /// <param name="fileName">Attachment file name</param>
        /// <returns>String representation of attachment content</returns>
        public string FetchAttachmentContentsByFilename(string fileName, Func<FileStream, string> attachmentTransformFunc = null)
        {
            Attachment matchedAttachment = null;
            foreach (Attachment attachment in OutlookModelObject.Attachments)
            {                
                // Names are compared ordinally and case-sensitively, and the first supported match
                // wins when names repeat.
                if (IsSupportedAttachment(attachment) && String.CompareOrdinal(attachment.FileName, fileName) == 0)
                {
                    matchedAttachment = attachment;
                    break;
                }
            }

            if (matchedAttachment == null)
            {
                return null;
            }
            return FetchAttachmentContents(matchedAttachment, attachmentTransformFunc);
        }

        /// <summary>
        /// NoInlining keeps this method a separate frame in stack traces.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FetchAttachmentContents(OutlookAttachment attachment, Func<FileStream, string> attachmentTransformFunc = null)
        {
            Attachment matchedAttachment = null;
            foreach (Attachment oomAttachment in OutlookModelObject.Attachments)
            {                
                // Matching is by Outlook's attachment index, so the index must come from the same
                // item's current collection.
                if (IsSupportedAttachment(oomAttachment) && oomAttachment.Index == attachment.Index)
                {
                    matchedAttachment = oomAttachment;
                    break;
                }
            }

            if (matchedAttachment == null)
            {
                return null;
            }
            return FetchAttachmentContents(matchedAttachment, attachmentTransformFunc);
        }

        /// <summary>
        /// Returns a list of attachments and their contents
        /// </summary>
        /// <returns>attachments as the key to the collection, and the contents as the value</returns>
        public Dictionary<OutlookAttachment, string> FetchAllTheAttachments(IAttachmentFilter filter = null, Func<FileStream, string> attachmentTransformFunc = null)
        {
            Dictionary<OutlookAttachment, string> filenameToAttachment = new Dictionary<OutlookAttachment, string>();

            // Unlike the single-attachment fetches, this path does not check
            // IsSupportedAttachment, so inline and OLE attachments with a file name are fetched
            // too.
            if (filter != null)
            {
                foreach (Attachment attachment in OutlookModelObject.Attachments)
                {                    
                    OutlookAttachment outlookAttachment = OutlookModelTypeFactory.CreateOutlookAttachment(attachment);
                    // Attachments without a file name are skipped; a failed fetch stores null as
                    // the value rather than dropping the key.
                    if (!string.IsNullOrEmpty(outlookAttachment.FileName) && filter.IsMatch(outlookAttachment))
                    {
                        // The dictionary is keyed by the OutlookAttachment instance; each loop
                        // creates a new one, so equal-looking attachments only collide if that
                        // type defines its own equality.
                        filenameToAttachment[outlookAttachment] = FetchAttachmentContents(attachment, attachmentTransformFunc);
                    }
                }
            }
            else
            {
                foreach (Attachment attachment in OutlookModelObject.Attachments)
                {                    
                    OutlookAttachment outlookAttachment = OutlookModelTypeFactory.CreateOutlookAttachment(attachment);
                    if (!string.IsNullOrEmpty(outlookAttachment.FileName))
                    {
                        filenameToAttachment[outlookAttachment] = FetchAttachmentContents(attachment, attachmentTransformFunc);
                    }
                }
            }
            return filenameToAttachment;
        }

        /// <summary>
        /// Returns a list of attachments
        /// </summary>
        /// <returns>List of attachments</returns>
        public List<OutlookAttachment> FetchAttachmentList(IAttachmentFilter filter = null)
        {
            List<OutlookAttachment> attachmentList = new List<OutlookAttachment>();

            if (filter != null)
            {
                foreach (Attachment attachment in OutlookModelObject.Attachments)
                {                    
                    OutlookAttachment outlookAttachment = OutlookModelTypeFactory.CreateOutlookAttachment(attachment);
                    if (filter.IsMatch(outlookAttachment))
                    {
                        attachmentList.Add(outlookAttachment);
                    }
                }
            }
            else
            {
                foreach (Attachment attachment in OutlookModelObject.Attachments)
                {                    
                    attachmentList.Add(OutlookModelTypeFactory.CreateOutlookAttachment(attachment));
                }
            }
            return attachmentList;
        }

        /// <summary>
        /// Remove specified attachments from attachment collection.
        /// </summary>
        /// <param name="filter">Filter conditions. If filter condition is null, remove all attachments. Otherwise compare attachment items with provided filter and remove them if filter check result is true.</param>
        public void RemoveAttachments(IAttachmentFilter filter = null)
        {
            // Indexes are gathered first and removed afterwards, because removing while
            // enumerating the collection would shift it.
            IList<int> matchedIndex = new List<int>();

            if (filter != null)
            {
                foreach (Attachment attachment in OutlookModelObject.Attachments)
                {
                    OutlookAttachment outlookAttachment = OutlookModelTypeFactory.CreateOutlookAttachment(attachment);
                    if (filter.IsMatch(outlookAttachment))
                    {
                        matchedIndex.Add(outlookAttachment.Index);
                    }
                }
            }
            else
            {
                foreach (Attachment attachment in OutlookModelObject.Attachments)
                {
                    OutlookAttachment outlookAttachment = OutlookModelTypeFactory.CreateOutlookAttachment(attachment);
                    matchedIndex.Add(outlookAttachment.Index);
                }
            }
            if (matchedIndex.Count > 0)
            {
                // Removal runs from the highest collected index down, so each removal leaves the
                // lower indexes still pointing at the same attachments.
                for (int idx = matchedIndex.Count - 1; idx >= 0; --idx)
                {
                    OutlookModelObject.Attachments.Remove(matchedIndex[idx]);
                }
            }
        }

        /// <summary>
        /// Displays the object.
        /// </summary>
        public bool Show()
        {
            bool showSuccess = false;
            try
            {
                // The inspector is released right after activation; if Activate throws it is not
                // released, and the error is logged with false returned.
                var inspector = OutlookModelObject.GetInspector;
                inspector.Activate();
                OfficeApplication.ReleaseComObject(inspector);
                showSuccess = true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            return showSuccess;
        }

        /// <summary>
        /// Generate a tempporay ASCII file name and return it's full name.
        /// </summary>
        /// <returns>The full path of a tempporay ASCII file.</returns>
        private static string GetTempFileName()
        {
            string tempFileFullName = null;
            try
            {                
                string tempFilePath = Path.GetTempPath();
                // avoid duplicate names for temp files.
                do
                {
                    // The dot is stripped from the random name and ".tmp" appended, giving names
                    // like "abcd1234xyz.tmp"; the loop retries until no such file exists.
                    tempFileFullName = tempFilePath + Path.GetRandomFileName().Replace(".", String.Empty) + ".tmp";
                }
                while (File.Exists(tempFileFullName));
            }
            catch (Exception ex)
            {
                // Failure to get the temp folder returns null, which callers treat as "cannot
                // fetch".
                OfficeLogger.Error(ex);
                return null;
            }
            return tempFileFullName;
        }
    }
}
