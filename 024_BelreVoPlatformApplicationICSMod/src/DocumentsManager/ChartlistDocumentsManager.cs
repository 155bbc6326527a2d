namespace BelreVo.Platform.Application.ICS.Model.DocumentsManager
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using Core;
    using Documents;
    using DocumentInfoCache;
    using IO;
    using Newtonsoft.Json;
    using Service;
    using Services;

    /// <summary>
    /// Provides access documents state and instances. Encapsulates <see cref="ChartlistDocument"/>.
    /// </summary>
    public class ChartlistDocumentsManager : ObservableObject
    {
        /// <summary>
        /// Store a list of opened documents
        /// </summary>
        private readonly Dictionary<FilePathInfo, ChartlistDocument> _openedDocuments;
        /// <summary>
        /// Holds the document shown in the Edit window; it starts as ChartlistDocument.Empty rather
        /// than null, so readers see a placeholder until a real document is opened.
        /// </summary>
        private readonly ObservableProperty<ChartlistDocument> _activeDocument;

        /// <summary>
        /// <see cref="IServiceProvider"/> for accessing various services by type.
        /// </summary>
        private IServiceProvider Services;

        /// <summary>
        /// Initializes a new instance of <see cref="ChartlistDocumentsManager"/> class.
        /// </summary>
        /// <param name="services">
        /// Instance of <see cref="IServiceProvider"/> used for accessing various services by their type.
        /// </param>
        public ChartlistDocumentsManager(IServiceProvider services)
        {
            this.Services = services;
            // The property is registered under ActiveDocumentPropertyName, so setting
            // ActiveDocument raises PropertyChanged with that name.
            this._activeDocument = this.CreateProperty(ActiveDocumentPropertyName, ChartlistDocument.Empty);
            // Keyed by the GUI file path; every method looks documents up by the exact
            // FilePathInfo value, so equal paths must compare equal as keys.
            this._openedDocuments = new Dictionary<FilePathInfo, ChartlistDocument>();
        }



        /// <summary>
        /// Name of the <see cref="ActiveDocument"/> property,
        /// used when raising the <see cref="ObservableObject.PropertyChanged"/> event.
        /// </summary>
        public const string ActiveDocumentPropertyName = "ActiveChartlistDocument";

        /// <summary>
        /// Observable property that indicates which <see cref="ChartlistDocument"/> is displayed in Edit window.
        /// </summary>
        public ChartlistDocument ActiveDocument
        {
            get { return this._activeDocument.Value; }
            set { this._activeDocument.Value = value; }
        }

        /// <summary>
        /// Create a new <see cref="ChartlistDocument"/>
        /// </summary>
        /// <param name="path">The file path of the new empty document</param>
        /// <param name="error">Error occured when creating the document</param>
        public ChartlistDocument CreateNewDocument(FilePathInfo path, out Exception error)
        {
            error = null;
            ChartlistDocument doc = null;
            // Only a root directory is accepted: either the separator on its own or an empty
            // directory. Any deeper folder is reported through error and no document is created.
            if (!path.Directory.Equals(GuiPath.DirectorySeparatorChar.ToString()) && !String.IsNullOrEmpty(path.Directory))
            {
                error = new InvalidOperationException("Cannot create new chartlist outside of root directories");
                return null;
            }
            // Reusing and clearing the opened instance keeps the dictionary entry and any
            // references to it pointing at the same object; a new instance here would make
            // SaveDocument throw its out-of-sync check.
            if (this._openedDocuments.ContainsKey(path))
            {
                doc = this._openedDocuments[path];
                doc.ClearDocument();
            }
            else
            {
                doc = new ChartlistDocument(new DocumentInfo(path));
            }

            // The save also adds the document to the opened list, but only when it succeeds; on
            // failure the new document is dropped and null is returned.
            this.SaveDocument(doc, out error);

            if (error != null)
            {
                return null;
            }

            // Request an update for the newly created document path.
            this.Services.GetServiceOrThrow<IDocumentInfoManager>()
                         .QueueFoldersFetchJobs(new List<FilePathInfo> { path.ParentPath }, true, false);

            return doc;

        }

        /// <summary>
        /// Save a <see cref="ChartlistDocument"/> to ICS plugin server
        /// </summary>
        /// <param name="doc">Chartlist document to be saved</param>
        /// <param name="error">Error occured when saving the document</param>
        public void SaveDocument(ChartlistDocument doc, out Exception error)
        {
            error = null;
            // A path already mapped to a different instance means two objects claim one file; this
            // throws rather than reporting through error, so callers must not pass a copy of an
            // opened document.
            if (this._openedDocuments.ContainsKey(doc.DocumentInfo.GuiFilePathInfo) && doc != this._openedDocuments[doc.DocumentInfo.GuiFilePathInfo])
            {
                throw new InvalidOperationException("The document gets out of sync.");
            }
            // OverwriteFile is always set, so creating over an existing path replaces its content
            // on the server.
            var request = new SaveChartlistDocumentRequest(doc) { OverwriteFile = true };

            var response = Services.GetServiceOrThrow<IServiceProtocolFactory>()
                .CreateProtocol<SaveChartlistDocumentResponse>()
                .Execute(request);

            if (response.Status != IcsServiceStatus.Success)
            {
                // A server exception is preferred; otherwise the message, or a fixed text when the
                // message is null, is wrapped in InvalidDataException.
                error = response.Exception
                        ?? new InvalidDataException(response.Message ?? "Error occured when saving chartlist document");
                return;
            }

            // Owner, write time and state come from the server response so the local info matches
            // what was stored.
            doc.DocumentInfo.Owner = response.Owner;
            doc.DocumentInfo.LastWriteTimeUtc = DocumentInfo.GetUtcTime(response.LastWriteTimeUtc);
            doc.DocumentInfo.DocumentState = DocumentSaveState.Saved;
            // Add the doc to opened documents list.
            this._openedDocuments[doc.DocumentInfo.GuiFilePathInfo] = doc;
        }

        /// <summary>
        /// Delete a specified <see cref="ChartlistDocument"/>
        /// </summary>
        /// <param name="path">Path of the chartlist document to be deleted</param>
        /// <param name="error">Error occured when deleting the document</param>
        public void DeleteDocument(FilePathInfo path, out Exception error)
        {
            error = null;

            var request = new DeleteDocumentRequest { GuiPathInfo = path };

            var response = this.Services.GetServiceOrThrow<IServiceProtocolFactory>()
                .CreateProtocol<DeleteDocumentResponse>()
                .Execute(request);

            if (response.Status != IcsServiceStatus.Success)
            {
                error = response.Exception
                        ?? new InvalidDataException(response.Message ?? String.Format("Error occured when deleting a chartlist document '{0}'", path.ToString()));
                return;
            }

            // The local entry and active document are cleared only after the server confirms the
            // delete; on failure both stay as they were.
            this._openedDocuments.Remove(path);
            // IsPathEquivalent is used here rather than key equality, so an active document whose
            // path is equivalent but not identical is also reset to Empty.
            if (this.ActiveDocument != null
                && GuiPath.IsPathEquivalent(this.ActiveDocument.DocumentInfo.GuiFilePathInfo, path))
            {
                this.ActiveDocument = ChartlistDocument.Empty;
            }
            
            // Request an update for the given document path.
            this.Services.GetServiceOrThrow<IDocumentInfoManager>()
                         .QueueFoldersFetchJobs(new List<FilePathInfo> { path.ParentPath }, true, false);
        }

        /// <summary>
        /// Rename a specified <see cref="ChartlistDocument"/>
        /// </summary>
        /// <param name="oldPath">Old document path</param>
        /// <param name="newPath">New document path</param>
        /// <param name="error">Error occured when renaming the document</param>
        public void RenameDocument(FilePathInfo oldPath, FilePathInfo newPath, out Exception error)
        {
            error = null;
            // The same root-only rule as creation applies to the target path; the old path is not
            // checked.
            if (!newPath.Directory.Equals(GuiPath.DirectorySeparatorChar.ToString()) && !String.IsNullOrEmpty(newPath.Directory))
            {
                error = new InvalidOperationException("Cannot create new chartlist outside of root directories");
                return;
            }

            var request = new RenameChartlistDocumentRequest(oldPath, newPath);

            var response = this.Services.GetServiceOrThrow<IServiceProtocolFactory>()
                .CreateProtocol<RenameChartlistDocumentResponse>()
                .Execute(request);

            if (response.Status != IcsServiceStatus.Success)
            {
                error = response.Exception
                        ?? new InvalidDataException(response.Message ?? String.Format("Error occured when renaming chartlist '{0}'", oldPath.ToString()));
                return;
            }
            
            // Only an opened document is rekeyed; it gets a copied DocumentInfo with the new path
            // and server metadata, and the same document object stays in place, so references held
            // elsewhere stay valid.
            if (this._openedDocuments.ContainsKey(oldPath))
            {
                var doc = this._openedDocuments[oldPath];
                var newDocInfo = DocumentInfo.CopyDocument(doc.DocumentInfo, newPath);
                newDocInfo.Owner = response.Owner;
                newDocInfo.LastWriteTimeUtc = DocumentInfo.GetUtcTime(response.LastWriteTimeUtc);
                newDocInfo.DocumentState = DocumentSaveState.Saved;
                doc.DocumentInfo = newDocInfo;
                // The old key is removed before the new one is written, so the document is never
                // listed under both paths.
                this._openedDocuments.Remove(oldPath);
                this._openedDocuments[newPath] = doc;
            }

            // Request an update for the given document path.
            this.Services.GetServiceOrThrow<IDocumentInfoManager>()
                         .QueueFoldersFetchJobs(new List<FilePathInfo> { oldPath.ParentPath, newPath.ParentPath }, true, false);
        }

        /// <summary>
        /// Open a <see cref="ChartlistDocument"/> for editing
        /// </summary>
        /// <param name="path">Path of the document</param>
        /// <param name="setAsActive">Flag indicates whether set the opened chartlist as active document or not</param>
        /// <param name="error">Error occured when opening the document</param>
        public ChartlistDocument OpenDocument(FilePathInfo path, Boolean setAsActive, out Exception error)
        {
            error = null;

            // An empty path throws instead of being reported through error, unlike the server
            // failures below.
            if (FilePathInfo.IsPathEmpty(path))
            {
                throw new ArgumentException("path is empty");
            }
            ChartlistDocument doc = null;
            // already opened the doc, do nothing.
            if (this._openedDocuments.ContainsKey(path))
            {
                // A document that is already open is returned without fetching again, so server
                // changes made since it was opened are not picked up here.
                doc = this._openedDocuments[path];
                
                if (setAsActive)
                {
                    this.ActiveDocument = doc;                    
                }

                return doc;
            }

            DocumentInfo docInfo = new DocumentInfo(path);

            var request = new FetchChartlistDocumentRequest(path);
            var response = this.Services.GetServiceOrThrow<IServiceProtocolFactory>()
                .CreateProtocol<FetchChartlistDocumentResponse>()
                .Execute(request);

            if (response.Status != IcsServiceStatus.Success)
            {
                error = response.Exception
                        ?? new InvalidDataException(response.Message ?? String.Format("Error occured when fetching chartlist document '{0}'", path.ToString()));
                return null;
            }

            docInfo.Description = response.Description;
            docInfo.Owner = response.Owner;
            docInfo.LastWriteTimeUtc = DocumentInfo.GetUtcTime(response.LastWriteTimeUtc);

            try
            {
                // Only JsonReaderException is turned into a FormatException through error; other
                // exceptions from FromJson propagate to the caller.
                doc = ChartlistDocument.FromJson(response.ChartlistJson);
            }
            catch (JsonReaderException)
            {
                String errMsg = String.Format("Error parsing chart list document. json: '{0}'", response.ChartlistJson);
                error = new FormatException(errMsg);
                return null;
            }
            
            // The info built from the response replaces whatever FromJson produced, so path, owner
            // and times always come from this fetch.
            doc.DocumentInfo = docInfo;

            if (setAsActive)
            {
                this.ActiveDocument = doc;
            }

            // The document is cached only after parsing succeeds, so a failed open leaves no entry
            // and the next call fetches again.
            this._openedDocuments[path] = doc;

            return doc;
        }

        /// <summary>
        /// Provides to open a whole chartlist to be edited as the same time when the current document
        /// is opened.
        /// </summary>
        public void OpenAllChartsAsActive()
        {
            // The active document is set to Empty rather than null, which leaves no single
            // chartlist active.
            this.ActiveDocument = ChartlistDocument.Empty;
        }

        /// <summary>
        /// Queue a refresh jobs for all online documents
        /// </summary>
        public void RefreshAllChartDocuments()
        {
            var staticResourceManager = this.Services.GetServiceOrThrow<IStaticResourceManager>();
            // Both flags are true here, while the other calls pass false as the last argument, so
            // this refresh differs from the per-folder updates.
            this.Services.GetServiceOrThrow<IDocumentInfoManager>().QueueFoldersFetchJobs(User.GetWritableOnlineDirectories(staticResourceManager), true, true);
        }
    }
}
