#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using system = System;
using System.Windows;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Application.ICS.Model.Services;
using log4net;

#endregion

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// The name the item is stored under inside the chart-list file. It is kept separately from any
    /// display name.
    /// </summary>
    public interface ChartlistInternalItem
    {
        string SerializedNameInFile { get; set; }
    }

    public interface IChartingFeatureData
    {
        ChartingFeatureDescriptor Descriptor { get; }
    }

    /// <summary>
    /// A flags enum, so values combine bitwise. None must stay 0 and new members must use unused
    /// powers of two.
    /// </summary>
    [Flags]
    public enum SaveDocumentOptions
    {
        None = 0,
        UpdateDocumentOnSave = 1
    }

    /// <summary>
    /// A flags enum: ReloadDirtyDocument and NewTab can be combined (value 3). Keep new members as
    /// distinct powers of two.
    /// </summary>
    [Flags]
    public enum OpenDocumentOptions
    {
        None = 0,
        ReloadDirtyDocument = 1,
        NewTab = 2,
    }

    /// <summary>
    /// Not a flags enum: the values pick exactly one target tab.
    /// </summary>
    public enum NewTabOptions
    {
        CurrentTab = 0,
        NewTab = 1,
    }


    /// <summary>
    /// Save state for documents
    /// </summary>
    public enum DocumentSaveState
    {
        /// <summary>
        /// New
        /// </summary>
        [Description("New")] New,
        /// <summary>
        /// Dirty
        /// </summary>
        [Description("Dirty")] Dirty,
        /// <summary>
        /// Saved
        /// </summary>
        [Description("Saved")] Saved,
    }

    public enum DocumentOperation
    {
        New,
        Open,
        Save
    }

    /// <summary>
    /// Each operation returns false on failure. The out-parameter overloads produce the document
    /// only through that out value.
    /// </summary>
    public interface IChartlistDocumentsManager
    {
        bool CreateNewDocument(FilePathInfo path, out ChartlistDocument doc);

        /// <summary>
        /// changeActiveDocument decides whether the opened document becomes the active one.
        /// </summary>
        bool OpenDocument(FilePathInfo path, bool changeActiveDocument, out ChartlistDocument doc);

        bool OpenDocument(ChartlistDocument doc, bool changeActiveDocument);

        bool SaveDocument(ChartlistDocument doc);

        bool DeleteDocument(ChartlistDocument doc);

        bool RenameDocument(ChartlistDocument doc, FilePathInfo newPath);

        ChartlistDocument GetChartlistDocument(DocumentInfo docInfo);
    }
}

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// A chart list or a group of it: an ordered list of charts and groups.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public abstract class ChartlistItemsWithChildren
    {
        private IEnumerable<ChartlistInternalItem> _children = new List<ChartlistInternalItem>();

        [JsonProperty("Children")]
        [JsonConverter(typeof(ChartlistInternalItemListJsonConverter))]
        public IEnumerable<ChartlistInternalItem> Children
        {
            get { return _children; }
            set { _children = value ?? new List<ChartlistInternalItem>(); }
        }
    }

    /// <summary>
    /// A named group of charts inside a chart list.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ChartlistInternalGroup : ChartlistItemsWithChildren, ChartlistInternalItem
    {
        public ChartlistInternalGroup(string name)
        {
            SerializedNameInFile = name;
        }

        [JsonProperty("SerializeName")]
        public string SerializedNameInFile { get; set; }
    }

    /// <summary>
    /// A chart of a chart list, stored under its GUI file path.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ChartlistInternalChart : ChartlistInternalItem
    {
        public ChartlistInternalChart()
        {
        }

        public ChartlistInternalChart(FilePathInfo guiFilePathInfo)
        {
            SerializedNameInFile = guiFilePathInfo.ToString();
        }

        [JsonProperty("SerializeName")]
        public string SerializedNameInFile { get; set; }

        /// <summary>
        /// The chart file the item names; empty when the name is no GUI path.
        /// </summary>
        public FilePathInfo GuiFilePathInfo
        {
            get
            {
                FilePathInfo path;
                return GuiPath.TryParseFilePathInfo(SerializedNameInFile ?? string.Empty, ".ICS_CHART", out path) ? path : FilePathInfo.Empty;
            }
        }
    }

    /// <summary>
    /// A chart list document: its charts and groups, with the batch and export options used to
    /// print or export them.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ChartlistDocument : ChartlistItemsWithChildren
    {
        private DocumentInfo _documentInfo = DocumentInfo.Empty;

        public static ChartlistDocument Empty => new ChartlistDocument(DocumentInfo.Empty);

        public ChartlistDocument(DocumentInfo docInfo)
        {
            DocumentInfo = docInfo;
        }

        public DocumentInfo DocumentInfo
        {
            get { return _documentInfo; }
            set { _documentInfo = value ?? DocumentInfo.Empty; }
        }

        [JsonProperty("BatchOptions")]
        public BatchOptions BatchOptions { get; set; } = new BatchOptions();

        [JsonProperty("ExportOptions")]
        public ExportOptions ExportOptions { get; set; } = new ExportOptions();

        [JsonProperty("FormatVersion")]
        public int FormatVersion
        {
            get { return 1; }
        }

        /// <summary>
        /// Drops every chart and group.
        /// </summary>
        public void ClearDocument()
        {
            Children = new List<ChartlistInternalItem>();
        }

        public static IEnumerable<FilePathInfo> ExtractChartFilePathsInOrder(ChartlistDocument document)
        {
            return ChartlistDocumentChartFileVisitor.ExtractChartFilePaths(document);
        }

        public static ChartlistDocument FromJson(string json)
        {
            return JsonConvert.DeserializeObject<ChartlistDocument>(json) ?? Empty;
        }

        public static string ToJson(ChartlistDocument document, Formatting formatting)
        {
            return JsonConvert.SerializeObject(document, formatting);
        }
    }
}
