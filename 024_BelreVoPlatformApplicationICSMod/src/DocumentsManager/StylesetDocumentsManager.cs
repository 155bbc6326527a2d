namespace BelreVo.Platform.Application.ICS.Model.DocumentsManager
{
    using System;
    using System.Collections.Concurrent;
    using System.ComponentModel.Composition;
    using Application.Composition;
    using Core;
    using Documents;
    using IO;
    using Service;
    using Services;


    /// <summary>
    /// Provides access to the <see cref="StylesetDocument"/>.
    /// </summary>
    [Export(typeof(StylesetDocumentsManager))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class StylesetDocumentsManager : ObservableObject
    {
        /// <summary>
        /// Simple cache to prevent constant server fetches of overly chatty code.
        /// Is effective while the lifetime of the application process.
        /// </summary>
        private static readonly ConcurrentDictionary<FilePathInfo, string> CachedStylesets =
            new ConcurrentDictionary<FilePathInfo, string>();


        /// <summary>
        /// Name of the <see cref="ActiveDocument"/> property,
        /// used when raising the <see cref="ObservableObject.PropertyChanged"/> event.
        /// </summary>
        public const string ActiveDocumentPropertyName = "ActiveStylesetDocument";

        /// <summary>
        /// Starts as a styleset with DocumentInfo.Empty, so ActiveDocument is never null after
        /// construction.
        /// </summary>
        private readonly ObservableProperty<StylesetDocument> _activeDocument;
        private readonly IServiceProtocolFactory _protocolFactory;

        /// <summary>
        /// Observable property that indicates which <see cref="StylesetDocument"/> is displayed in Edit window.
        /// </summary>
        public StylesetDocument ActiveDocument
        {
            // There is no setter; the active document changes only through OpenDocument, so
            // ActiveDocumentChanged is always raised with each change.
            get { return this._activeDocument.Value; }
        }


        /// <summary>
        /// Occurs when the active document property is changed.
        /// Required to update the editor.
        /// </summary>
        public event EventHandler<ValueChangedEventArgs<StylesetDocument>> ActiveDocumentChanged;

        /// <summary>
        /// The part is shared, so MEF gives every importer one instance and therefore one active
        /// styleset.
        /// </summary>
        [ImportingConstructor]
        public StylesetDocumentsManager(
            [TORVOZOProtocolFactory] IServiceProtocolFactory serviceProtocolFactory)
        {
            if (serviceProtocolFactory == null) throw new ArgumentNullException("serviceProtocolFactory");
            
            this._protocolFactory = serviceProtocolFactory;
            this._activeDocument = CreateProperty(ActiveDocumentPropertyName, new StylesetDocument(DocumentInfo.Empty));
        }

       
        /// <summary>
        /// Open a <see cref="StylesetDocument"/> for editing or use.
        /// </summary>
        /// <param name="guiFilePath"> Path of the document </param>
        /// <param name="error"> Error occurred when opening the document </param>
        /// <param name="useCache">Whether or not the cache should be used.</param>
        public void OpenDocument(FilePathInfo guiFilePath, out Exception error, bool useCache = true)
        {
            var document = FetchDocument(guiFilePath, out error, useCache);

            // A cancelled fetch returns null with no error; the active document is then left
            // unchanged.
            if (error != null || document == null) return;

            OpenDocumentImpl(document, out error);
        }

        /// <summary>
        /// Open a <see cref="StylesetDocument"/> for editing or use.
        /// </summary>
        /// <param name="document">the document to open without triggering any loading.</param>
        /// <param name="error"> Error occurred when opening the document </param>
        public void OpenDocument(StylesetDocument document, out Exception error)
        {
            OpenDocumentImpl(document, out error);
        }


        /// <summary>
        /// Fetch a <see cref="StylesetDocument"/> Document from the top chart widget
        /// </summary>
        /// <param name="guiFilePath">Path of the document</param>
        /// <param name="error">Error occurred when fetching the document</param>
        /// <param name="useCache">Whether or not the cache should be read before hitting the API.</param>
        private StylesetDocument FetchDocument(FilePathInfo guiFilePath, out Exception error, bool useCache)
        {
            error = null;
            StylesetDocument doc = null;

            // Just first check to see if the GUI PATH is already opened and if initialized. If the same 
            // we just return that without fetching. (Is useful if clicking the "activate" (edit) button
            // for an already opened document in the current designstudio).
            if (this.ActiveDocument != null
                && guiFilePath.Equals(this.ActiveDocument.DocumentInfo.GuiFilePathInfo)
                && !(guiFilePath.Equals(FilePathInfo.Empty)))
            {
                return this.ActiveDocument;     // return active doc with filled content and XML,
            }

            // Fail fast if the request is in the local cache.
            string content;
            // The cache is static and is never cleared here, so entries live until the process
            // ends and edits made on the server later are not seen while useCache is true.
            if (useCache && CachedStylesets.TryGetValue(guiFilePath, out content))
            {
                // A cache hit builds a new document object each time. Its reference then differs
                // from the active one, so opening it raises the change event again.
                return new StylesetDocument(new DocumentInfo(guiFilePath))
                {
                    StylesetXml = content
                };
            }

            var fda = _protocolFactory.CreateProtocol<FetchStylesetDocumentResponse>();
            var request = new FetchStylesetDocumentRequest(guiFilePath);

            var response = fda.Execute(request);

            switch (response.Status)
            {
                case IcsServiceStatus.Success:
                    string styleSetXml = response.StylesetContent;
                    doc = new StylesetDocument(new DocumentInfo(guiFilePath)) { StylesetXml = styleSetXml };

                    if (useCache)
                    {
                        // AddOrUpdate stores the newest content whether or not the key already
                        // exists; with useCache false the cache is neither read nor written.
                        CachedStylesets.AddOrUpdate(
                            guiFilePath, 
                            key => styleSetXml,
                            (key, previousValue) => styleSetXml
                        );
                    }
                    break;
                case IcsServiceStatus.Failure:
                    // A null Message still gives an InvalidOperationException, just without a
                    // message.
                    error = response.Exception ?? new InvalidOperationException(response.Message);
                    break;
                case IcsServiceStatus.Cancel:
                    break;
                default:
                    // Any status other than these three throws instead of being reported through
                    // error.
                    throw new InvalidOperationException("Unexpected service status.");
            }

            return doc;
        }

        private void OpenDocumentImpl(StylesetDocument document, out Exception error)
        {
            error = null;
         
            // We've already opened the doc.
            if (document == this.ActiveDocument) return;

            try
            {
                // Send any events *before* changing the active document.
                OnActiveDocumentChange(this.ActiveDocument, document);
                this._activeDocument.Value = document;
            }
            catch (FormatException ex)
            {
                error = ex;
            }
        }

        /// <summary>
        /// Raise Active Document Changed event.
        /// </summary>
        /// <param name="oldDoc">the older document.</param>
        /// <param name="newDoc">the new document.</param>
        private void OnActiveDocumentChange(StylesetDocument oldDoc,StylesetDocument newDoc)
        {
            ValueChangedEventArgs<StylesetDocument> args =
                new ValueChangedEventArgs<StylesetDocument>(oldDoc, newDoc);
            // The handler is copied to a local first, so an unsubscribe between the null check and
            // the call cannot cause a null reference.
            var handler = this.ActiveDocumentChanged;
            if (handler != null)
            {
                handler(this, args);
            }
        }
    }
}
