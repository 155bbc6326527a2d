using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Application.Composition;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Model.Resources;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using LoggingConstants = BelreVo.Platform.Application.ICS.Model.Logging.LoggingConstants;

namespace BelreVo.Platform.Application.ICS.Model.DocumentsManager
{
    /// <summary>
    /// Manages List of ChartDocuments
    /// </summary>
    [Export(typeof(ChartDocumentsManager))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class ChartDocumentsManager : ObservableObject, IAsyncRequestForData, INotifyPropertyChangedWithData
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ChartDocumentsManager"/> class.
        /// </summary>
        [ImportingConstructor]
        public ChartDocumentsManager(IStaticResourceManager srm, IDocumentInfoManager dim, [TORVOZOProtocolFactory] IServiceProtocolFactory spf, ILoggingService loggingService)
        {
            Contract.Requires(srm != null);
            Contract.Requires(dim != null);
            Contract.Requires(spf != null);

            DocumentInfoManager = dim;
            ServiceProtocolFactory = spf;
            LogService = loggingService;
            _activeDocument = CreateProperty<ChartDocument>(ActiveDocumentPropertyName);
            // Insertion order is the tab order published through "OpenedDocuments". Keys compare
            // with GuiPath equivalence.
            _openedDocument = new OrderedDictionary<FilePathInfo, DocumentInfo>(new FilePathInfoEqualityComparer());
            _newPathBlacklist = new HashSet<FilePathInfo>();
            // The cache, and the configured capacity it reads, is only created on first use.
            _documentCacheLazy = new System.Lazy<ChartDocumentStore>(() =>
                new ChartDocumentStore(srm.ConfigInfo.DocumentCacheCapacity)
            );
        }

        /// <summary>
        /// Base name for generated untitled documents
        /// </summary>
        private readonly string DefaultNewDocumentName = "Untitled";

        /// <summary>
        /// Gets the document cache.
        /// </summary>
        /// <value>The document cache.</value>
        private ChartDocumentStore DocumentCache { get { return _documentCacheLazy.Value; } }

        /// <summary>
        /// Gets or sets the num new documents.
        /// </summary>
        /// <value>The num new documents.</value>
        private int NumNewDocuments { get; set; }

        /// <summary>
        /// Gets or sets the document info manager.
        /// </summary>
        /// <value>The document info manager.</value>
        private IDocumentInfoManager DocumentInfoManager { get; set; }

        /// <summary>
        /// Gets or sets the service protocol manager.
        /// </summary>
        /// <value>The service protocol manager.</value>
        private IServiceProtocolFactory ServiceProtocolFactory { get; set; }

        /// <summary>
        /// Gets or sets the logging service.
        /// </summary>
        /// <value>The logging service.</value>
        private ILoggingService LogService { get; set; }

        /// <summary>
        /// Event fired when ActiveChartDocument Changed
        /// </summary>
        public event EventHandler<ActiveChartDocumentChangedEventArgs> ActiveDocumentChanged;
        /// <summary>
        /// Event fired when document needs to be updated
        /// </summary>
        public event EventHandler<UpdateDocumentEventArgs<ChartDocument>> UpdateDocument;

        /// <summary>
        /// Gets the document that is currently active
        /// </summary>
        public ChartDocument ActiveDocument
        {
            get { return _activeDocument.Value; }
            private set { _activeDocument.Value = value; }
        }
        private readonly ObservableProperty<ChartDocument> _activeDocument;

        /// <summary>
        /// The property name of this class which can be used to check for changes in it's value.
        /// </summary>
        public const string ActiveDocumentPropertyName = "ActiveChartDocument";

        /// <summary>
        /// Returns a set of documents that have unsaved changes.
        /// </summary>
        public IEnumerable<ChartDocument> UnsavedDocuments
        {
            get { return DocumentCache.DirtyDocuments; }
        }

        /// <summary>
        /// Stores information of opened documents
        /// </summary>
        private readonly OrderedDictionary<FilePathInfo, DocumentInfo> _openedDocument;
        private readonly System.Lazy<ChartDocumentStore> _documentCacheLazy;

        /// <summary>
        /// Paths that must not be used for new untitled documents
        /// </summary>
        private readonly HashSet<FilePathInfo> _newPathBlacklist;

        /// <summary>
        /// Simple check to see if a document is dirty
        /// </summary>
        /// <param name="guiFilePath">The document file path.</param>
        /// <returns>True if the doc at that path is dirty</returns>
        public bool IsDocumentDirty(FilePathInfo guiFilePath)
        {
            // We only want to check for the in-session cached version of the ActiveDocument
            if (ActiveDocument != null && GuiPath.IsPathEquivalent(guiFilePath, ActiveDocument.DocumentInfo.GuiFilePathInfo))
            {
                // The active document is not in the cache while it is active (it is written in
                // only when swapped out), so its own state is authoritative.
                return !ActiveDocument.DocumentInfo.IsSaved; // dirty == "not saved"
            }

            return DocumentCache.ContainsDirtyDocument(guiFilePath);
        }

        /// <summary>
        /// Simple check to see if a document is cached.
        /// </summary>
        /// <param name="guiFilePath">The document file path.</param>
        /// <returns>True if a document exists in the cache at the specified path.</returns>
        public bool IsDocumentCached(FilePathInfo guiFilePath)
        {
            return DocumentCache.ContainsDocument(guiFilePath);
        }

        #region NewDocument()
        /// <summary>
        /// Creates a new untitled chart document
        /// </summary>
        /// <remarks>
        /// The caller is responsible for handling the argument exception that could be thrown (if the name is taken).
        /// </remarks>
        private void NewDocumentImpl(string chartName, Func<Pair<ChartDocument, Exception>> chartDocFunc, bool isPrototypeDocument)
        {
            Contract.Requires(chartDocFunc != null);

            // Generate a file path for this document
            var path = GenerateNewDocumentGuiFilePath(chartName);
            var doc = new DocumentInfo(path);

            // Copy prototype chart document if it exists
            ChartDocument defaultDocument = null;
            var chartDocument = chartDocFunc();
            var protoDoc = chartDocument.First;
            var error = chartDocument.Second;
            if (error != null || protoDoc == null)
            {
                // If error received or no document received, fall back to empty chart
                defaultDocument = new ChartDocument(doc);
                defaultDocument.IsPrototypeDocument = false;
                // Do NOT rethrow the exception.  We presume that higher levels in the code will
                // use the throws clause to catch
            }
            else
            {
                // User chart document
                defaultDocument = ChartDocument.CopyDocument(protoDoc, doc);
                defaultDocument.IsPrototypeDocument = isPrototypeDocument;
            }
            // In any case, we need to set the chart type
            if (protoDoc != null)
            {
                // This also runs on the error path when a prototype came back with an error, so
                // the fallback chart keeps the requested chart type.
                defaultDocument.ChartType = protoDoc.ChartType;
            }

            // Create documents
            Exception setActiveDocumentError = null;
            // The document is made active before any fetch error is rethrown. Even when the
            // prototype fails to load, the user gets the empty fallback chart, and the caller
            // still sees the exception.
            SetActiveDocument(defaultDocument, DocumentOperation.New, out setActiveDocumentError);

            // rethrow necessary exceptions
            if (error != null)
            {
                // The prototype error is thrown before the activation error, so when both occur
                // the caller only sees this one.
                throw error;
            }

            if (setActiveDocumentError != null)
            {
                throw setActiveDocumentError;
            }
        }

        /// <summary>
        /// Creates a new untitled chart document
        /// </summary>
        public void NewDocument(string chartName, ChartType chartType)
        {
            Contract.Requires(chartType != ChartType.UNKNOWN);
            NewDocumentImpl(chartName, () =>
            {
                Exception error = null;
                ChartDocument protoDoc = null;
                // We only try to open a prototype document if the chart type has an associated prototype document name.
                if (!string.IsNullOrEmpty(chartType.GetPrototypeDocumentName()))
                {
                    // On a FormatException, protoDoc stays null and error is set, so
                    // NewDocumentImpl falls back to an empty chart and then rethrows.
                    TryOpenDocument(() =>
                    {
                        try
                        {
                            protoDoc = ChartDocument.FromJson(ConfigFileReader.ReadFile(chartType.GetPrototypeDocumentName()));
                        }
                        catch (JsonException jsonErr)
                        {
                            // Converting to FormatException lets TryOpenDocument catch it and swap
                            // in a readable message. TryOpenDocument catches only FormatException,
                            // so a JsonException would pass through untranslated.
                            throw new FormatException(string.Empty, jsonErr);
                        }
                    },
                    chartType.GetPrototypeDocumentName(),
                    out error);
                }
                // Otherwise, we will create a new document and initialize it with chart type.
                else
                {
                    // Chart types without a prototype file start from a blank document that
                    // carries only the chart type.
                    protoDoc = new ChartDocument();
                    protoDoc.ChartType = chartType;
                }
                return new Pair<ChartDocument, Exception>(protoDoc, error);
            },
            true);    // new documents are prototype documents
        }

        /// <summary>
        /// Creates a new untitled chart document
        /// </summary>
        public void NewDocumentFromExistingChart(string chartName, ChartDocumentFilePath baseChartPath)
        {
            NewDocumentImpl(chartName, () =>
            {
                Exception error = null;
                var protoDoc = GetDocument(baseChartPath, true, out error);

                return new Pair<ChartDocument, Exception>(protoDoc, error);
            },
            false);    // newly copied documents are never prototype documents
        }

        /// <summary>
        /// Creates a new untitled chart document
        /// </summary>
        public void NewDocumentFromExistingChart(string chartName, ChartDocument chartDoc)
        {
            // ignore any errors when trying to get the document
            NewDocumentImpl(chartName, () => new Pair<ChartDocument, Exception>(chartDoc, null), false);    // newly copied documents are never prototype documents
        }
        #endregion NewDocument()

        /// <summary>
        /// Opens the document at the given path
        /// </summary>
        /// <returns>Returns <see cref="DocumentLoadResult.Success"/> if document successfully opened</returns>
        /// <param name="path">The path of the document to open.</param>
        /// <param name="options">Header option flags</param>
        /// <returns></returns>
        public DocumentLoadResult OpenDocument(ChartDocumentFilePath path, OpenDocumentOptions options)
        {
            using (LogService.GetLoggers(new HashSet<string> { LoggingConstants.OpenChart, LoggingConstants.TabSwitchLoggingKey })
                             .GetDisposableTimer(LoggingConstants.OpenDocumentByFilePath))
            {
                Exception error = null;
                bool reload = options.HasFlag(OpenDocumentOptions.ReloadDirtyDocument);

                var tab = GetDocument(path, reload, out error);
                if (error != null)
                {
                    return DocumentLoadResult.Failure(error);
                }

                // user opened currently active tab, which means there is no new tab to open
                if (tab != ActiveDocument)
                {
                    // Only a different document is activated. Asking for the current one succeeds
                    // without any events.
                    return OpenDocumentImpl(tab);
                }

                return DocumentLoadResult.Success;
            }
        }

        /// <summary>
        /// At the specified path, returns a <see cref="ChartDocument"/> if it exists
        /// </summary>
        /// <param name="path">The path of the document to get.</param>
        /// <param name="reload">Forces a reload of the document if <c>True</c>, otherwise <c>False</c> loads from the cache (memory or local)</param>
        /// <param name="error">Any errors if generated.</param>
        public ChartDocument GetDocument(ChartDocumentFilePath path, bool reload, out Exception error)
        {
            using (LogService.GetLoggers(new HashSet<string>
                                         { LoggingConstants.OpenChart, LoggingConstants.TabSwitchLoggingKey })
                             .GetDisposableTimer(LoggingConstants.GetDocument))
            {
                error = null;
                ChartDocument doc = null;

                // Check for uninitialized/empty path
                if (FilePathInfo.IsPathEmpty(path.BasePath))
                {
                    // An empty base path yields the shared empty document with no error.
                    return ChartDocument.Empty;
                }

                // Skip this section and always reload for unsaved docs, because they live in the client
                // and might have changed since the last time they are cached. Using the cached version would
                // mean the most recent version of the doc isn't used.
                if (!reload && ActiveDocument != null && GuiPath.IsPathEquivalent(ActiveDocument.DocumentInfo.GuiFilePathInfo, path.BasePath))
                {
                    // When not reloading, the live active instance is returned, so unsaved
                    // in-memory edits are kept.
                    doc = ActiveDocument;
                }

                /// The only other time we don't re-fetch the document state from the server is when the client
                /// has the requested document cached AND the doc IS NOT the active doc AND reload is FALSE.
                if (doc == null)
                {
                    doc = DocumentCache.GetDocument(path.ToFilePathInfo());
                    if (doc != null)
                    {
                        if (reload)
                        {
                            // On reload, any cached copy, dirty or clean, is discarded so the
                            // server version is fetched.
                            DocumentCache.RemoveDocument(doc.DocumentInfo.GuiFilePathInfo);
                            doc = null;
                        }
                    }
                }

                if (doc == null)
                {
                    var filePathInfo = path.ToFilePathInfo();
                    try
                    {
                        doc = FetchChartDocument(path, out error);
                    }
                    catch (FormatException formatErr)
                    {
                        // Only a FormatException from the fetch is translated. Other exceptions
                        // propagate out of GetDocument.
                        string errMsg = TranslateFormatExceptionToErrorMessage(filePathInfo.ToString(), formatErr);
                        error = new FormatException(errMsg, formatErr);
                    }

                    if (doc != null)
                    {
                        // A freshly fetched document is marked Saved and given the requested path
                        // before caching, so it goes into the clean LRU store.
                        doc.DocumentInfo.DocumentState = DocumentSaveState.Saved;
                        doc.DocumentInfo.GuiFilePathInfo = path.ToFilePathInfo();
                        // Update cache
                        DocumentCache.AddDocument(doc);
                    }
                }

                // Check if doc exists and has working path
                if (doc != null && path.HasWorkingPath())
                {
                    // A working path means the caller is looking at an edited copy, so the
                    // document takes on the base path and is no longer marked Saved.
                    doc.DocumentInfo.GuiFilePathInfo = path.BasePath;
                    // Only a working path on the "*NEW_CHART:" volume (ordinal, ignoring case)
                    // counts as new. For example, "*new_chart:/Untitled3.ICS_CHART" becomes New
                    // and can only be saved through SaveAsDocument, while any server volume
                    // becomes Dirty.
                    bool isPathDirty = string.Compare(path.BasePath.Volume, "*NEW_CHART:", StringComparison.OrdinalIgnoreCase) != 0;

                    doc.DocumentInfo.DocumentState = isPathDirty ? DocumentSaveState.Dirty : DocumentSaveState.New;
                }
                return doc;
            }
        }

        /// <summary>
        /// Returns <see cref="DocumentLoadResult.Success"/> if the request succeeds, otherwise describes errors and success condition.
        /// </summary>
        public DocumentLoadResult OpenDocument(ChartDocument chartDoc)
        {
            // user opened currently active tab, which means there is no new tab to open
            if (chartDoc != ActiveDocument)
            {
                return OpenDocumentImpl(chartDoc);
            }

            return DocumentLoadResult.Success;
        }


        /// <summary>
        /// Saves the given document.  Throws <see cref="FormatException"/> if template is of incompatible version.
        /// </summary>
        /// <param name="doc">The document to save</param>
        /// <param name="error">Any errors that occurred while saving</param>
        /// <returns>True if the save was successful, otherwise <c>false</c></returns>
        public bool SaveDocument(ChartDocument doc, out Exception error)
        {
            error = null;

            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }

            // Check if given doc is the active doc and replaces with active doc if so
            if (HasSamePathAsActiveDocument(doc))
            {
                doc = ActiveDocument;
            }

            // New documents have no server path, and read-only ones cannot be written. Both return
            // false with error still null.
            if (doc.DocumentInfo.DocumentState == DocumentSaveState.New || doc.DocumentInfo.IsReadOnly)
            {
                // Empty path, not saved
                // NEW chart save should call SaveAsDocument instead
                // READ ONLY cannot be saved
                return false;
            }

            SaveChartDocumentsImpl(new List<ChartDocument> { doc }, SaveDocumentOptions.None, out error);
            return error == null;
        }

        /// <summary>
        /// Saves the given documents.
        /// </summary>
        /// <param name="chartDocuments">List of chart documents to save</param>
        /// <param name="error">Any errors that occurred while saving</param>
        /// <returns>True if the save was successful, otherwise <c>false</c></returns>
        public bool SaveDocuments(IList<ChartDocument> chartDocuments, out Exception error)
        {
            error = null;
            if (chartDocuments == null)
            {
                throw new ArgumentNullException("chartDocuments");
            }
            var errorBuilder = new StringBuilder();
            var savableDocuments = new List<ChartDocument>();

            // Determine which documents cannot be saved this way
            for (int i = 0; i < chartDocuments.Count; ++i)
            {
                // Check if given doc is the active doc and replaces with active doc if so
                if (HasSamePathAsActiveDocument(chartDocuments[i]))
                {
                    // The caller's list is modified in place, so after the call it holds the
                    // active instance wherever the paths matched.
                    chartDocuments[i] = ActiveDocument;
                }

                ChartDocument document = chartDocuments[i];
                // recall that new documents do not yet have assigned file paths
                if (document.DocumentInfo.DocumentState == DocumentSaveState.New)
                {
                    if (errorBuilder.Length > 0)
                    {
                        errorBuilder.Append(Environment.NewLine);
                    }

                    errorBuilder.Append(DocumentsManagerResources.CannotSaveNewDocument);
                }
                else
                {
                    // The parameter chartDocuments is updated in SaveChartDocumentsImpl
                    savableDocuments.Add(document);
                }
            }

            SaveChartDocumentsImpl(savableDocuments, SaveDocumentOptions.None, out error);

            // Update soap exception msg
            if (error != null)
            {
                if (errorBuilder.Length > 0)
                {
                    errorBuilder.Append(Environment.NewLine);
                }
                errorBuilder.Append(error.Message);
            }

            // The result is false if any document was new, even when every other document was
            // saved.
            return errorBuilder.Length == 0;
        }

        /// <summary>
        /// Saves a document with the given path info.
        /// </summary>
        /// <param name="doc">The document to save</param>
        /// <param name="docInfo">The document information.</param>
        /// <param name="error">Any errors that occurred while saving</param>
        /// <returns>True if the save was successful, otherwise <c>false</c></returns>
        public ChartDocument SaveAsDocument(ChartDocument doc, DocumentInfo docInfo, out Exception error)
        {
            error = null;
            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }

            if (docInfo == null)
            {
                throw new ArgumentNullException("docInfo");
            }

            // Check if given doc is the active doc and replaces with active doc if so
            if (HasSamePathAsActiveDocument(doc))
            {
                doc = ActiveDocument;
            }

            // Only update the active doc if the given doc is the active document in this tab.  If the given document is not the active doc, this doc became the active doc somehow during the save process, so ignore this step.
            SaveDocumentOptions options = SaveDocumentOptions.None;
            // The update flag is fixed before the copy is made, because the copy is never the
            // active document and would not trigger the update by itself.
            if (doc == ActiveDocument)
            {
                options |= SaveDocumentOptions.UpdateDocumentOnSave;
            }

            // Create a copy of this doc for the save as directory
            var newDoc = ChartDocument.CopyDocument(doc, docInfo);

            SaveChartDocumentsImpl(new List<ChartDocument> { newDoc }, options, out error);
            if (error == null)
            {
                if (doc == ActiveDocument)
                {
                    SetActiveDocument(newDoc, DocumentOperation.Save, out error);
                }

                // The old path is dropped from the open list. When the copy was active,
                // SetActiveDocument has already added the new path.
                _openedDocument.Remove(doc.DocumentInfo.GuiFilePathInfo);
                OnPropertyChanged("OpenedDocuments", _openedDocument.Values.ToList());

                // The target folder's listing is refreshed so the new file shows up.
                DocumentInfoManager.QueueFoldersFetchJobs(new List<FilePathInfo> { docInfo.GuiFilePathInfo.ParentPath }, true);
                return newDoc;
            }

            // null means the save failed; error holds the reason.
            return null;
        }

        /// <summary>
        /// Updates the active document manually by firing off the trigger event to
        /// ensure the active document is in sync with the client
        /// </summary>
        public void UpdateActiveDocument()
        {
            // firing off this event will force the ChartContainerController to update
            // the current active document in the client
            UpdateDocument(this, new UpdateDocumentEventArgs<ChartDocument>(ActiveDocument));
        }

        /// <summary>
        /// Batch list service to black list new path
        /// </summary>
        public void BlacklistNewPath(FilePathInfo[] filePaths)
        {
            foreach (var filePathInfo in filePaths)
            {
                // Duplicates are ignored. Blacklisted paths are only skipped when untitled names
                // are generated.
                _newPathBlacklist.Add(filePathInfo);
            }
        }

        /// <summary>
        /// Determines whether given document has the same guiFilePath as the ActiveDocument
        /// </summary>
        private bool HasSamePathAsActiveDocument(ChartDocument doc)
        {
            Contract.Requires(doc != null);

            return ActiveDocument != null &&
                ActiveDocument.DocumentInfo.GuiFilePathInfo == doc.DocumentInfo.GuiFilePathInfo;
        }

        /// <summary>
        /// Generates the new document gui file path.
        /// </summary>
        /// <returns>Path to the server side file</returns>
        private FilePathInfo GenerateNewDocumentGuiFilePath(string chartName)
        {
            var untitledDocumentPath = FilePathInfo.Empty;
            if (!string.IsNullOrEmpty(chartName))
            {
                // Use the incoming name
                untitledDocumentPath = new FilePathInfo
                {
                    Volume = "*NEW_CHART:",
                    Directory = "/",
                    Name = chartName, // No explicit numbering
                    Signature = ".ICS_CHART"
                };
                return untitledDocumentPath;
            }

            bool pathExists;
            do
            {
                untitledDocumentPath = new FilePathInfo
                {
                    Volume = "*NEW_CHART:",
                    Directory = "/",
                    Name = DefaultNewDocumentName + (++NumNewDocuments),
                    Signature = ".ICS_CHART"
                };
                // Paths are skipped if they are blacklisted, held in either cache store, or
                // already used by the active document. The loop ends at the first number not
                // taken.
                pathExists = _newPathBlacklist.Contains(untitledDocumentPath);
                pathExists = pathExists || DocumentCache.ContainsDocument(untitledDocumentPath);
                pathExists = pathExists || (ActiveDocument != null && ActiveDocument.DocumentInfo.GuiFilePathInfo.Equals(untitledDocumentPath));
            } while (pathExists);

            if (FilePathInfo.IsPathEmpty(untitledDocumentPath))
            {
                throw new Exception("Did not generate a valid untitled file path.");
            }
            return untitledDocumentPath;
        }

        /// <summary>
        /// <see cref="OpenDocument(ChartDocument)"/>
        /// </summary>
        private DocumentLoadResult OpenDocumentImpl(ChartDocument chartDoc)
        {
            using (LogService.GetLoggers(new HashSet<string> { LoggingConstants.OpenChart, LoggingConstants.TabSwitchLoggingKey })
                             .GetDisposableTimer(LoggingConstants.OpenDocumentImpl))
            {
                if (chartDoc == null) { throw new ArgumentNullException("chartDoc"); }

                Exception error;
                SetActiveDocument(chartDoc, DocumentOperation.Open, out error);
                if (error != null)
                {
                    return DocumentLoadResult.Failure(error);
                }

                // Check for template version
                var incomingTemplateVersion = TemplatizerUtils.ReadTemplateVersion(chartDoc);

                // Detect template version
                if ((incomingTemplateVersion ?? Versions.Current) > Versions.Current)
                {
                    return DocumentLoadResult.SuccessWithWarning(
                        ModelStrings.TemplateVersionWarningMessage,
                        ModelStrings.TemplateVersionWarningMessageDetails);
                }

                return DocumentLoadResult.Success;
            }
        }

        /// <summary>
        /// Returns a <see cref="ChartDocument"/> at the specified path by fetching it from a remote source.
        /// </summary>
        /// <returns>Chart doc at given path</returns>
        private ChartDocument FetchChartDocument(ChartDocumentFilePath tabPath, out Exception error)
        {
            var filePathInfo = tabPath.ToFilePathInfo();

            using (LogService.GetLoggers(new HashSet<string> { LoggingConstants.OpenChart, LoggingConstants.TabSwitchLoggingKey })
                             .GetDisposableTimer(LoggingConstants.FetchCharthDocument))
            {
                error = null;

                // Get the charting features via the service protocol
                var fetchTemplateProtocol = ServiceProtocolFactory.CreateProtocol<FetchTemplateResponse>();
                var fetchTemplateRequest = new FetchTemplateRequest(filePathInfo, tabPath.WorkingPath);
                var fetchTemplateResponse = fetchTemplateProtocol.Execute(fetchTemplateRequest);

                if (fetchTemplateResponse.Status == IcsServiceStatus.Success)
                {
                    DocumentInfo documentInfo;
                    // Reusing the stored DocumentInfo keeps the same instance for an already open
                    // path, which OnActiveDocumentChanged relies on to match by reference.
                    if (_openedDocument.ContainsKey(filePathInfo))
                    {
                        // Use the given chart name because it's the same chart
                        documentInfo = _openedDocument[filePathInfo];
                    }
                    else
                    {
                        // Use server filename because we dont have this open, or this is a copy
                        documentInfo = new DocumentInfo(filePathInfo);
                    }

                    // Supplementary member data
                    documentInfo.Description = fetchTemplateResponse.Description;
                    documentInfo.Owner = fetchTemplateResponse.Owner;

                    // create transient chart document
                    var chartDoc = new ChartDocument(documentInfo)
                    {
                        Template = fetchTemplateResponse.TemplateXml,
                        DrawingTools = fetchTemplateResponse.DrawingJson,
                        ChartType = ChartType.UNKNOWN   // temporary assignment in order to read the template.
                    };

                    // if there is an error parsing the feature collection, continue without it
                    if (!string.IsNullOrEmpty(fetchTemplateResponse.ChartingFeatureCollection))
                    {
                        chartDoc.FeatureCollection = ChartingFeatureCollection.FromJson(fetchTemplateResponse.ChartingFeatureCollection);
                    }

                    // Database chart types will not be saved in the Server template until they are signed.
                    // At this point, the ChartTypes are unknown so the unsigned database chart types will come back as a ChartType.UNKNOWN
                    // There are cases where we want to recognize these charts
                    // as ChartType.DATABASE so they lay out properly and the data request used to build the chart
                    // isn't deemed SINGLE_TEMPLATE_CHART by ICS core. 
                    // Therefore, we'll read this from the chart document json file. This will recognized unsigned DATABASE charts as DATABASE types.

                    ChartType chartType = default(ChartType);
                    // TryParse with ignore case true. On failure chartType is left alone and
                    // chartDoc keeps UNKNOWN.
                    bool result = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods.TryParse(fetchTemplateResponse.ChartType, true, out chartType);
                    if (result)
                    {
                        chartDoc.ChartType = chartType;
                    }
                    chartDoc.DocumentInfo.LastWriteTimeUtc = DocumentInfo.GetUtcTime(fetchTemplateResponse.LastWriteTimeUtc);
                    return chartDoc;
                }

                Exception exception = fetchTemplateResponse.Exception;
                if (exception == null)
                {
                    // A failed status always produces an exception, so a null return always comes
                    // with error set.
                    exception = new InvalidDataException(fetchTemplateResponse.Message ?? "Error occurred when fetching chart document");
                }
                error = exception;
                return null;
            }
        }

        /// <summary>
        /// Save ChartDocuments
        /// </summary>
        /// <param name="chartDocuments">List of documents to save</param>
        /// <param name="saveOptions">Any flags choosing the save options that can be used</param>
        /// <param name="error">Any errors that occurred while saving</param>
        private void SaveChartDocumentsImpl(List<ChartDocument> chartDocuments, SaveDocumentOptions saveOptions, out Exception error)
        {
            error = null;
            var errorBuilder = new StringBuilder();
            var saveDict = new Dictionary<string, ChartDocument>(StringComparer.OrdinalIgnoreCase);

            // log argument exception
            if (chartDocuments == null) { throw new ArgumentNullException("chartDocuments"); }

            // update active chart doc
            foreach (var document in chartDocuments)
            {
                // Read-only documents are not sent and add an error line. If every document was
                // read-only, the method returns early with error built from those lines.
                if (document.DocumentInfo.IsReadOnly)
                {
                    // dont update any file path making the read only chart
                    errorBuilder.Append(string.Format(DocumentsManagerResources.ErrorSavingReadOnlyChart, document.DocumentInfo.GuiFilePathInfo.Name));
                    continue;
                }

                //either the active doc or by the save options
                if (document == ActiveDocument || saveOptions.HasFlag(SaveDocumentOptions.UpdateDocumentOnSave))
                {
                    // fire off the event to update the active document
                    var eventData = new UpdateDocumentEventArgs<ChartDocument>(document);
                    UpdateDocument(this, eventData);
                }

                // build dict with key and value
                saveDict[document.DocumentInfo.GuiFilePathInfo.ToStringWithSignature()] = document;
            }

            // if save dict is empty
            if (!saveDict.Any())
            {
                if (errorBuilder.Length > 0)
                {
                    error = new InvalidOperationException(errorBuilder.ToString());
                }
                return;
            }

            // Get the charting features via the service protocol
            var saveChartDocumentsProtocol = ServiceProtocolFactory.CreateProtocol<SaveChartDocumentsResponse>();
            var saveChartDocumentsRequest = new SaveChartDocumentRequest(saveDict.Values.ToList());
            // Saving always replaces an existing file at the target path.
            saveChartDocumentsRequest.OverwriteFile = true;

            var saveChartDocumentsResponse = saveChartDocumentsProtocol.Execute(saveChartDocumentsRequest);

            // soap exception, directory not found, no write permissions, ...
            if (saveChartDocumentsResponse.Status != IcsServiceStatus.Success)
            {
                if (errorBuilder.Length > 0)
                {
                    errorBuilder.Append(Environment.NewLine);
                }

                errorBuilder.Append(saveChartDocumentsResponse.Message);
                // The service's own exception is preferred; the joined messages are used only when
                // the service gave none.
                error = saveChartDocumentsResponse.Exception ?? new InvalidOperationException(errorBuilder.ToString());
                return;
            }

            foreach (var saveChartResponse in saveChartDocumentsResponse.Files)
            {
                // build path info from saving path and get document from saving path
                var path = saveChartResponse.FilePath;
                ChartDocument document;

                // Response paths are matched against the request keys ignoring case. A file the
                // server reports that was not in the request, or one marked unsuccessful, adds an
                // error line, and the remaining files are still processed.
                if (!saveDict.TryGetValue(path, out document) || !saveChartResponse.Success)
                {
                    // save fail for one of them
                    if (errorBuilder.Length > 0)
                    {
                        errorBuilder.Append(Environment.NewLine);
                    }

                    errorBuilder.Append(string.Format(DocumentsManagerResources.ErrorSavingChart, path)); // path: FilePathInfo.ToString
                    continue;
                }

                // set document state to saved
                document.DocumentInfo.DocumentState = DocumentSaveState.Saved;

                document.DocumentInfo.Owner = saveChartResponse.Owner;
                document.DocumentInfo.LastWriteTimeUtc = DocumentInfo.GetUtcTime(saveChartResponse.LastWriteTimeUtc);

                if (document == ActiveDocument || saveOptions.HasFlag(SaveDocumentOptions.UpdateDocumentOnSave))
                {
                    // The entry at the active document's path is removed before the saved document
                    // is recached. This matters when the saved document is a copy under a new
                    // path, as in save-as: the old active entry must not linger.
                    DocumentCache.RemoveDocument(ActiveDocument.DocumentInfo.GuiFilePathInfo);
                }
                // Re-adding places the document in the clean LRU store, because its state was just
                // set to Saved.
                DocumentCache.UpdateCachedDocument(document);
            }

            if (errorBuilder.Length > 0)
            {
                error = new InvalidOperationException(errorBuilder.ToString());
            }
        }

        /// <summary>
        /// Checks for the presence of an unsaved active document.
        /// </summary>
        /// <returns>True if unsaved active document exists</returns>
        private bool IsActiveDocumentDirty()
        {
            if (ActiveDocument == null)
            {
                return false;
            }

            return !ActiveDocument.DocumentInfo.IsSaved;
        }

        /// <summary>
        /// Calls SoftSave on the unsaved active document.
        /// </summary>
        private void SoftSaveActiveDocument()
        {
            if (ActiveDocument == null)
            {
                return;
            }

            // Allow listeners to update the active document in order to soft save it correctly
            var eventData = new UpdateDocumentEventArgs<ChartDocument>(ActiveDocument);
            // Listeners may write the editor state into the document here, which can change
            // whether it is still dirty.
            UpdateDocument(this, eventData);

            // only save document if it's dirty still after possibly updated
            if (!IsActiveDocumentDirty())
            {
                return;
            }

            SoftSaveDocument(ActiveDocument);
        }

        /// <summary>
        /// Saves document state onto server.
        /// </summary>
        /// <param name="doc">Document</param>
        private void SoftSaveDocument(ChartDocument doc)
        {
            if (doc == null)
            {
                return;
            }

            if (doc.DocumentInfo.IsSaved)
            {
                // A saved document is switched to Dirty before caching, so it moves into the
                // unbounded dirty store instead of the evicting LRU one.
                doc.DocumentInfo.DocumentState = DocumentSaveState.Dirty;
            }

            DocumentCache.UpdateCachedDocument(doc);
        }

        /// <summary>
        /// Safely tries to open the given document, returning null if it fails.
        /// </summary>
        /// <param name="a">The action to attempt.</param>
        /// <param name="filepath">The file path or name of the file being attempted.</param>
        /// <param name="error">If the operation was unsuccessful, any exception encountered.</param>
        private void TryOpenDocument(Action a, string filepath, out Exception error)
        {
            error = null;

            try
            {
                a();
            }
            catch (FormatException formatErr)
            {
                var errMsg = TranslateFormatExceptionToErrorMessage(filepath, formatErr);
                error = new FormatException(errMsg, formatErr);
            }
        }

        /// <summary>
        /// Sets the active document.
        /// </summary>
        /// <param name="doc">The document to set.</param>
        /// <param name="docOperation">The document operation.</param>
        /// <param name="error">Set to an exception if an error occurs, otherwise <c>null</c></param>
        private void SetActiveDocument(ChartDocument doc, DocumentOperation docOperation, out Exception error)
        {
            error = null;

            // Before another document replaces the active one, the outgoing document is written
            // into the cache. A Save operation keeps the same logical document, so nothing is
            // soft-saved in that case.
            if (DocumentOperation.Save != docOperation && doc != ActiveDocument)
            {
                if (ActiveDocument != null && ActiveDocument != ChartDocument.Empty)
                {
                    SoftSaveActiveDocument();
                }
            }

            var args = new ActiveChartDocumentChangedEventArgs(ActiveDocument, doc, docOperation);

            TryOpenDocument(
                () =>
                {
                    var eventHandler = ActiveDocumentChanged;
                    if (eventHandler != null)
                    {
                        eventHandler(this, args);
                    }
                },
                doc.DocumentInfo.GuiFilePathInfo.ToString(), out error);

            // if there's an error, reset out of the cache.
            if (error != null)
            {
                // When a handler throws a FormatException, the cached copy at that path is dropped
                // so the next open fetches it again. Other exception types are not caught here and
                // propagate to the caller.
                DocumentCache.RemoveDocument(doc.DocumentInfo.GuiFilePathInfo);
            }

            // Reactivating the document that is already active changes nothing and raises no list
            // or path notifications. Save is the exception: it must go through so the saved copy
            // replaces the active one.
            if (doc == ActiveDocument && DocumentOperation.Save != docOperation)
            {
                // We don't want to save documents we're not actively editing until they have been changed.
                // In the common operation, we don't cache recently opened charts, we wait till they are closed
                // just prior to setting a new doc as active
                return;
            }

            // We do NOT need to save the currently active document to the cache here.
            // When the active doc is swapped out of the active doc position, it is internally saved in this
            // function during SoftSaveActiveDocument

            // Set it to the active document
            ActiveDocument = doc;
            // This runs after ActiveDocument is assigned, so listeners to the open-document list
            // already see the new active document.
            OnActiveDocumentChanged(args);
        }

        /// <summary>
        /// Returns a more user friendly "error message" to users.
        /// </summary>
        private static string TranslateFormatExceptionToErrorMessage(string filePath, FormatException formatErr)
        {
            // Generate a more useful error for use explaining why the template couldn't be used.
            string err;
            // The match is on the exact message text. Any other FormatException gets the generic
            // corrupt-document message.
            if (formatErr.Message == "Incompatible template version")
            {
                err = string.Format("Chart: {0} was created in a newer version of BelreVo and is incompatible with the version you are currently running.  Please update your version of BelreVo to view this chart correctly.\n\nContact BelreVo Support for assistance.", filePath);
            }
            else // For some reason the backend doesn't even catch invalid json exception
            {
                err = string.Format("Unable to open '{0}'.\nThis document may be corrupt.\n\nPlease contact BelreVo Support for assistance.", filePath);
            }

            return err;
        }

        /// <summary>
        /// updates open doc array and handles document cache
        /// It will be called when updating active document
        /// </summary>
        private void OnActiveDocumentChanged(ActiveChartDocumentChangedEventArgs e)
        {
            if (e == null)
            {
                return;
            }

            var documentInfo = e.NewValue.DocumentInfo;

            // Documents with an empty path, such as ChartDocument.Empty, are never added to the
            // open list and raise no notifications.
            if (FilePathInfo.IsPathEmpty(documentInfo.GuiFilePathInfo))
            {
                return;
            }

            bool isUpdated = false;

            // The match is by DocumentInfo reference, not by path. FetchChartDocument reuses the
            // stored DocumentInfo for open paths, which is what lets a renamed document be found
            // here.
            for (int i = 0; i < _openedDocument.Count; ++i)
            {
                // Found existing doc at the same/equivalent location in the already *open* document list
                if (_openedDocument.ElementAt(i).Value == documentInfo)
                {
                    // Check if path needs update before running check
                    if (!GuiPath.IsPathEquivalent(_openedDocument.ElementAt(i).Key, documentInfo.GuiFilePathInfo))
                    {
                        var keepPath = _openedDocument.ElementAt(i).Key;

                        // Removing under the new path first avoids a duplicate key when the
                        // document is reinserted under that path.
                        _openedDocument.Remove(documentInfo.GuiFilePathInfo);

                        // Preserve the relative order of items in the old path, remove from the list, then insert at the original position in the newly named list
                        // Using the "open doc" list for this, normally this should be based off a authorative list from the server (i.e. last opened list) 
                        i = _openedDocument.IndexOfKey(keepPath);
                        _openedDocument.Remove(keepPath);
                        _openedDocument.Insert(i, documentInfo.GuiFilePathInfo, documentInfo);
                    }

                    isUpdated = true;
                    break;
                }
            }

            // In case path changed by file info
            if (!isUpdated && _openedDocument.ContainsKey(documentInfo.GuiFilePathInfo))
            {
                // reset the document info to the up-to-date value for this tab opened doc list
                _openedDocument[documentInfo.GuiFilePathInfo] = documentInfo;
                isUpdated = true;
            }

            // Otherwise add the document to the list of open docs
            if (!isUpdated)
            {
                // Paths not yet open are appended, so the list order follows the order in which
                // tabs were first activated.
                _openedDocument.Add(documentInfo.GuiFilePathInfo, documentInfo);
            }

            OnPropertyChanged("OpenedDocuments", _openedDocument.Values.ToList());
            OnPropertyChanged("CurrentChart", documentInfo.GuiFilePathInfo);

            // A document stops being a prototype once it has been shown as active, so later copies
            // from it are ordinary charts.
            e.NewValue.IsPrototypeDocument = false;
        }

        /// <summary>
        /// Interface to allow consumers of the services to ask for all data
        /// </summary>
        /// <param name="prop">The prop.</param>
        public void RequestForCopyOfData(string prop)
        {
            // Only "CurrentChart" and "OpenedDocuments" are answered; other names are ignored.
            // With no active document, "CurrentChart" sends nothing.
            if (prop == "CurrentChart")
            {
                if (ActiveDocument == null)
                {
                    return;
                }

                // set CurrentChart to active document path
                OnPropertyChanged(prop, ActiveDocument.DocumentInfo.GuiFilePathInfo);
            }
            else if (prop == "OpenedDocuments")
            {
                OnPropertyChanged(prop, _openedDocument.Values.ToList());
            }
        }

        #region INotifyPropertyChangedWithData Members and Methods

        /// <summary>
        /// Event handler for when property has changed.
        /// </summary>
        public event EventHandler<PropertyChangedWithDataEventArgs> PropertyChangedWithData;

        /// <summary>
        /// Fire the PropertyChanged for a specified property.
        /// </summary>
        /// <param name="propertyName">name of proprety that has changed.</param>
        /// <param name="data">additional property changed data formatted in an object.</param>
        protected void OnPropertyChanged(string propertyName, object data)
        {
            var handler = this.PropertyChangedWithData;
            if (handler != null)
            {
                handler(this, new PropertyChangedWithDataEventArgs(propertyName, data));
            }
        }

        #endregion

        #region Private Classes

        /// <summary>
        /// Contains all the state information associated with existing cached chart documents.
        /// </summary>
        private class ChartDocumentStore
        {
            /// <summary>
            /// Default capacity of the document cache
            /// </summary>
            private const int FallbackCapacity = 75;

            public ChartDocumentStore(int capacity = FallbackCapacity)
            {
                // Only saved documents live in the LRU cache, so only they can be evicted; dirty
                // and new documents sit in a plain dictionary where capacity is just the initial
                // size, so they are kept until removed explicitly.
                this._cleanDocuments = new LruCache<FilePathInfo, ChartDocument>(capacity, new FilePathInfoEqualityComparer());
                // The key pairs a normalized path with a save state, so one path can hold a Dirty
                // entry and a New entry side by side. Lookups must try each unsaved state in turn.
                this._dirtyDocuments = new Dictionary<KeyValuePair<FilePathInfo, DocumentSaveState>, ChartDocument>(capacity);
            }

            // This datastructure is supposed to be mimicking a multimap
            private readonly Dictionary<KeyValuePair<FilePathInfo, DocumentSaveState>, ChartDocument> _dirtyDocuments;
            private readonly LruCache<FilePathInfo, ChartDocument> _cleanDocuments;

            /// <summary>
            /// Because .NET computes the hashcode of each key in the dictionary, notably System.String, we need to normalize the key.
            /// </summary>
            private FilePathInfo NormalizeFilePath(FilePathInfo filepath)
            {
                return new FilePathInfo
                {
                    Volume = filepath.Volume.ToUpperInvariant(),
                    Directory = filepath.Directory.ToUpperInvariant(),
                    Name = filepath.Name.ToUpperInvariant(),
                    Signature = filepath.Signature.ToUpperInvariant()
                };
            }

            /// <summary>
            /// Attempts to generate a key matching the arguments specified.  Returns true if successful.
            /// Otherwise returns false.
            /// </summary>
            private bool GenerateKey(FilePathInfo guiFilePath, DocumentSaveState docState, out KeyValuePair<FilePathInfo, DocumentSaveState> key)
            {
                key = new KeyValuePair<FilePathInfo, DocumentSaveState>(NormalizeFilePath(guiFilePath), docState);
                // An empty path never produces a usable key, so such documents are not stored as
                // dirty and lookups for them miss.
                return !FilePathInfo.IsPathEmpty(key.Key);
            }

            public IEnumerable<ChartDocument> SavedDocuments { get { return _cleanDocuments.GetValues(); } }
            public IEnumerable<ChartDocument> DirtyDocuments { get { return _dirtyDocuments.Values; } }

            public bool ContainsDocument(FilePathInfo guiFilePath)
            {
                return ContainsDirtyDocument(guiFilePath) ||
                       _cleanDocuments.ContainsKey(NormalizeFilePath(guiFilePath));
            }

            public bool ContainsDirtyDocument(FilePathInfo guiFilePath)
            {
                return DocumentInfo.UnsavedDocumentStates.Any(docState =>
                {
                    KeyValuePair<FilePathInfo, DocumentSaveState> key;
                    return GenerateKey(guiFilePath, docState, out key) && _dirtyDocuments.ContainsKey(key);
                });
            }

            public ChartDocument GetDocument(FilePathInfo guiFilePath)
            {
                // Lookup order is Dirty, then New, then clean, so an unsaved copy always shadows a
                // saved one at the same path.
                return GetDirtyDocument(guiFilePath, DocumentSaveState.Dirty) ??
                        GetDirtyDocument(guiFilePath, DocumentSaveState.New) ??
                        _cleanDocuments.Get(guiFilePath);
            }

            private ChartDocument GetDirtyDocument(FilePathInfo guiFilePath, DocumentSaveState docState)
            {
                KeyValuePair<FilePathInfo, DocumentSaveState> key;
                if (!GenerateKey(guiFilePath, docState, out key))
                {
                    return null;
                }

                ChartDocument doc = null;
                _dirtyDocuments.TryGetValue(key, out doc);
                return doc;
            }

            public void AddDocument(ChartDocument doc)
            {
                if (doc == null)
                {
                    return;
                }

                // Saved documents go to the LRU store by raw path, since its comparer handles
                // case. Unsaved ones are keyed by normalized path plus state.
                if (doc.DocumentInfo.IsSaved)
                {
                    _cleanDocuments.Add(doc.DocumentInfo.GuiFilePathInfo, doc);
                    return;
                }

                KeyValuePair<FilePathInfo, DocumentSaveState> key;
                if (!GenerateKey(doc.DocumentInfo.GuiFilePathInfo, doc.DocumentInfo.DocumentState, out key))
                {
                    return;
                }

                _dirtyDocuments[key] = doc;
            }

            public void RemoveDocument(FilePathInfo guiFilePath)
            {
                _cleanDocuments.Remove(guiFilePath);
                // Every unsaved state is cleared, so no stale Dirty or New entry survives for the
                // path.
                DocumentInfo.UnsavedDocumentStates.ForEach(docState => RemoveDirtyDocument(guiFilePath, docState));
            }

            private void RemoveDirtyDocument(FilePathInfo guiFilePath, DocumentSaveState docState)
            {
                KeyValuePair<FilePathInfo, DocumentSaveState> key;
                if (!GenerateKey(guiFilePath, docState, out key))
                {
                    return;
                }
                _dirtyDocuments.Remove(key);
            }

            /// <summary>
            /// Exploits the normalization process of the cache to be able to remove and add the doc automatically to the appropriate collection.
            /// </summary>
            public void UpdateCachedDocument(ChartDocument doc)
            {
                // Removing first keeps a document from appearing in both stores after its state
                // changes between saved and unsaved.
                RemoveDocument(doc.DocumentInfo.GuiFilePathInfo);
                AddDocument(doc);
            }
        }

        /// <summary>
        /// Helper to ensure that FilePathInfo equivalent equals might not give the desired result
        /// Use OrdinalIgnoreCase, so HashSet/Dictionary would work
        /// </summary>
        private class FilePathInfoEqualityComparer : IEqualityComparer<FilePathInfo>
        {
            bool IEqualityComparer<FilePathInfo>.Equals(FilePathInfo first, FilePathInfo second)
            {
                return GuiPath.IsPathEquivalent(first, second);
            }

            int IEqualityComparer<FilePathInfo>.GetHashCode(FilePathInfo obj)
            {
                var normalized = new FilePathInfo
                {
                    Volume = string.Equals(obj.Volume, "BelreVo:") ? "Ics_charts:".ToUpper(CultureInfo.InvariantCulture) : obj.Volume.ToUpper(CultureInfo.InvariantCulture),
                    Directory = obj.Directory.ToUpper(CultureInfo.InvariantCulture),
                    Name = obj.Name.ToUpper(CultureInfo.InvariantCulture),
                    Signature = obj.Signature.ToUpper(CultureInfo.InvariantCulture)
                };

                return normalized.GetHashCode();
            }
        }
        #endregion
    }
}
