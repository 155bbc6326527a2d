using System;
using System.Collections.Generic;
using System.Globalization;
using BelreVo.Platform.Application.ICS.IO;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Where a document lives on the GUI file system, who owns it, when it was last written and
    /// whether it is saved. Serialized as its format version and GUI file path only; the
    /// <see cref="Serialization.DocumentInfoJsonConverter"/> reads it back.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class DocumentInfo : BelreVo.Platform.Application.ICS.General.IAsyncRequestForData
    {
        /// <summary>
        /// The format version written with every document info.
        /// </summary>
        public const int FormatVersion = 1;

        /// <summary>
        /// The states of a document that still has changes to save.
        /// </summary>
        public static readonly List<DocumentSaveState> UnsavedDocumentStates =
            new List<DocumentSaveState> { DocumentSaveState.New, DocumentSaveState.Dirty };

        /// <summary>
        /// A new document info without a path.
        /// </summary>
        public static DocumentInfo Empty => new DocumentInfo(FilePathInfo.Empty);

        public DocumentInfo(FilePathInfo guiFilePathInfo)
        {
            GuiFilePathInfo = guiFilePathInfo;
            DocumentState = DocumentSaveState.New;
            Owner = string.Empty;
            Description = string.Empty;
            LastWriteTimeUtc = DateTime.UtcNow;
        }

        [JsonProperty("FormatVersion")]
        private int SerializedFormatVersion => FormatVersion;

        [JsonProperty("GuiFilePath")]
        private string GuiFilePath => GuiFilePathInfo.ToString();

        public FilePathInfo GuiFilePathInfo { get; set; }

        public DocumentSaveState DocumentState { get; set; }

        public bool IsSaved => DocumentState == DocumentSaveState.Saved;

        /// <summary>
        /// Documents in the read-only volumes cannot be saved in place.
        /// </summary>
        public bool IsReadOnly => !FilePathInfo.IsPathEmpty(GuiFilePathInfo) && !FilePathInfo.IsFilePathWritable(GuiFilePathInfo);

        public string Owner { get; set; }

        public string Description { get; set; }

        public DateTime LastWriteTimeUtc { get; set; }

        /// <summary>
        /// A copy of the document info under another path.
        /// </summary>
        public static DocumentInfo CopyDocument(DocumentInfo docInfo, FilePathInfo newPath)
        {
            return new DocumentInfo(newPath)
            {
                DocumentState = docInfo.DocumentState,
                Owner = docInfo.Owner,
                Description = docInfo.Description,
                LastWriteTimeUtc = docInfo.LastWriteTimeUtc
            };
        }

        /// <summary>
        /// Reads a time written by the file services in the sortable UTC ("u") format; anything else
        /// gives the current time.
        /// </summary>
        public static DateTime GetUtcTime(string utcTime)
        {
            DateTime result;
            if (DateTime.TryParseExact(utcTime, "u", CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out result))
            {
                return result;
            }
            return DateTime.UtcNow;
        }

        /// <summary>
        /// Answers the chart panes' copy requests: "FilePath" (the GUI path) and "IsSaved".
        /// </summary>
        public void RequestForCopyOfData(string dataName)
        {
            object data = dataName == "FilePath" ? GuiFilePathInfo : dataName == nameof(IsSaved) ? (object)IsSaved : null;
            if (data != null)
            {
                PropertyChangedWithData?.Invoke(this, new BelreVo.Platform.Application.ICS.General.PropertyChangedWithDataEventArgs(dataName, data));
            }
        }

        public event EventHandler<BelreVo.Platform.Application.ICS.General.PropertyChangedWithDataEventArgs> PropertyChangedWithData;
    }
}
