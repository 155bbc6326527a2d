#region

using System;
using System.Collections.Generic;
using System.Linq;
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
    public abstract class ChartlistItemsWithChildren : IAsyncRequestForData
    {
        public const string ChildrenProperty = "Children";
        public const string LabelProperty = "Label";

        private IEnumerable<ChartlistInternalItem> _children = new List<ChartlistInternalItem>();

        [JsonProperty("Children")]
        [JsonConverter(typeof(ChartlistInternalItemListJsonConverter))]
        public IEnumerable<ChartlistInternalItem> Children
        {
            get { return _children; }
            set { _children = value ?? new List<ChartlistInternalItem>(); }
        }

        /// <summary>
        /// The name the chart-list editor shows.
        /// </summary>
        public abstract string Label { get; }

        /// <summary>
        /// The charts of this list and of all its groups.
        /// </summary>
        public int ChartsCount()
        {
            return Children.Sum(child => child is ChartlistItemsWithChildren group ? group.ChartsCount() : 1);
        }

        /// <summary>
        /// Appends a chart for each path; a path that is empty or already a chart here is skipped.
        /// Returns whether anything was added (the list needs saving).
        /// </summary>
        public bool AddCharts(IEnumerable<FilePathInfo> paths)
        {
            var children = Children.ToList();
            var added = false;
            foreach (var path in paths)
            {
                if (FilePathInfo.IsPathEmpty(path) || children.OfType<ChartlistInternalChart>().Any(chart => chart.GuiFilePathInfo == path))
                {
                    continue;
                }
                children.Add(new ChartlistInternalChart(path));
                added = true;
            }
            if (added)
            {
                SetChildren(children);
            }
            return added;
        }

        /// <summary>
        /// Adds a group; an empty name becomes the first free "New Group", "New Group (2)", ...
        /// A name another group here has is refused through <paramref name="error"/>.
        /// </summary>
        public ChartlistInternalGroup AddNewGroup(string name, ref Exception error)
        {
            if (string.IsNullOrEmpty(name))
            {
                name = NewGroupName;
                for (var number = 2; HasGroup(name); number++)
                {
                    name = string.Format("{0} ({1})", NewGroupName, number);
                }
            }
            else if (HasGroup(name))
            {
                error = new ArgumentException(string.Format("A group named '{0}' already exists", name), nameof(name));
                return null;
            }
            var group = new ChartlistInternalGroup(name);
            SetChildren(Children.Concat(new ChartlistInternalItem[] { group }).ToList());
            return group;
        }

        /// <summary>
        /// Renames one of this list's groups; an empty name or one another group has is refused.
        /// </summary>
        public void RenameChildGroup(ChartlistInternalGroup group, string newName, ref Exception error)
        {
            if (string.IsNullOrWhiteSpace(newName))
            {
                error = new ArgumentException("A group needs a name", nameof(newName));
                return;
            }
            if (!Children.Contains(group))
            {
                error = new ArgumentException("The group is not in this chart list", nameof(group));
                return;
            }
            if (Children.OfType<ChartlistInternalGroup>().Any(other => other != group && other.SerializedNameInFile == newName))
            {
                error = new ArgumentException(string.Format("A group named '{0}' already exists", newName), nameof(newName));
                return;
            }
            group.Rename(newName);
            SetChildren(Children.ToList());
        }

        /// <summary>
        /// Inserts the item at the index (-1 or past the end: at the end); a group can't go into itself.
        /// </summary>
        public void AddElement(ChartlistInternalItem item, int index, ref Exception error)
        {
            if (ReferenceEquals(item, this))
            {
                error = new ArgumentException("A group can't contain itself", nameof(item));
                return;
            }
            var children = Children.ToList();
            children.Insert(index < 0 || index > children.Count ? children.Count : index, item);
            SetChildren(children);
        }

        public void DeleteElement(ChartlistInternalItem item)
        {
            var children = Children.ToList();
            if (children.Remove(item))
            {
                SetChildren(children);
            }
        }

        /// <summary>
        /// The item's place among this list's children, -1 when it is none of them.
        /// </summary>
        public int ChildIndex(ChartlistInternalItem item)
        {
            return Children.ToList().IndexOf(item);
        }

        /// <summary>
        /// Moves one of the children to the index (clamped to the list).
        /// </summary>
        public void ReorderElement(ChartlistInternalItem item, int index)
        {
            var children = Children.ToList();
            if (!children.Remove(item))
            {
                return;
            }
            children.Insert(Math.Max(0, Math.Min(index, children.Count)), item);
            SetChildren(children);
        }

        private const string NewGroupName = "New Group";

        private bool HasGroup(string name)
        {
            return Children.OfType<ChartlistInternalGroup>().Any(group => group.SerializedNameInFile == name);
        }

        private void SetChildren(List<ChartlistInternalItem> children)
        {
            _children = children;
            OnPropertyChanged(ChildrenProperty, children.ToList());
        }

        #region IAsyncRequestForData

        /// <summary>
        /// Answers with a copy of the children or the label; other names send nothing.
        /// </summary>
        public virtual void RequestForCopyOfData(string dataName)
        {
            if (dataName == ChildrenProperty)
            {
                OnPropertyChanged(dataName, Children.ToList());
            }
            else if (dataName == LabelProperty)
            {
                OnPropertyChanged(dataName, Label);
            }
        }

        public event EventHandler<PropertyChangedWithDataEventArgs> PropertyChangedWithData;

        protected void OnPropertyChanged(string propertyName, object data)
        {
            PropertyChangedWithData?.Invoke(this, new PropertyChangedWithDataEventArgs(propertyName, data));
        }

        #endregion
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

        public override string Label => SerializedNameInFile;

        internal void Rename(string newName)
        {
            SerializedNameInFile = newName;
            OnPropertyChanged(LabelProperty, newName);
        }
    }

    /// <summary>
    /// A chart of a chart list, stored under its GUI file path.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ChartlistInternalChart : ChartlistInternalItem, IAsyncRequestForData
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

        /// <summary>
        /// The chart's path, as the editor's copy requests name it.
        /// </summary>
        public FilePathInfo Path => GuiFilePathInfo;

        #region IAsyncRequestForData

        public void RequestForCopyOfData(string dataName)
        {
            if (dataName == nameof(Path))
            {
                PropertyChangedWithData?.Invoke(this, new PropertyChangedWithDataEventArgs(dataName, Path));
            }
        }

        public event EventHandler<PropertyChangedWithDataEventArgs> PropertyChangedWithData;

        #endregion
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

        public override string Label => DocumentInfo.GuiFilePathInfo.Name;

        /// <summary>
        /// Answers also with the document's path (GuiFilePathInfo).
        /// </summary>
        public override void RequestForCopyOfData(string dataName)
        {
            if (dataName == nameof(DocumentInfo.GuiFilePathInfo))
            {
                OnPropertyChanged(dataName, DocumentInfo.GuiFilePathInfo);
                return;
            }
            base.RequestForCopyOfData(dataName);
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

        /// <summary>
        /// A copy that shares nothing with the document but its document info.
        /// </summary>
        public static ChartlistDocument CopyDocument(ChartlistDocument document)
        {
            var copy = FromJson(ToJson(document, Formatting.None));
            copy.DocumentInfo = document.DocumentInfo;
            return copy;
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
