#region

using System;
using System.ComponentModel;
using system = System;
using System.Windows;
using BelreVo.Platform.IcsAppBase.CrossCutting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Contracts;
using BelreVo.Platform.Application.ICS.General.Document;
using BelreVo.Platform.Application.ICS.General.Jobs;
using BelreVo.Platform.Application.ICS.IO;
using Newtonsoft.Json;
using IDataSource = BelreVo.Platform.Contracts.IDataSource;
using IDynamicDataSource = BelreVo.Platform.Contracts.IDynamicDataSource;
using Chart = BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Chart.Chart;
using IFormatProvider = BelreVo.Platform.Contracts.IFormatProvider;
using IServiceProvider = BelreVo.Platform.Contracts.IServiceProvider;
using IValueProvider = BelreVo.Platform.Contracts.IValueProvider;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Chart;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Documents.Tabsets;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Application.ICS.Model.Services;
using IServiceProperty = BelreVo.Platform.Contracts.IServiceProperty;
using ICSData.Services;
using log4net;
using BelreVo.Platform.Application.ICS.General.Search;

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
