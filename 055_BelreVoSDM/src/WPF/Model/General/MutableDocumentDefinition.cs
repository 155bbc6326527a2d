using System;
using SDMUtilities.Utilities;
using SDMUtilities.Models;
using BelreVo.SDM.WPF.ViewModels;
using EvtaTra.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// A definition for documents outside the online network, with change notification so bindings
    /// follow Url and Title edits.
    /// </summary>
    public class MutableDocumentDefinition : ViewModelBase, IDocumentDefinition
    {
        private SDMUtilities.Models.DocumentType _documentType;
        private string                            _url;
        /// <summary>
        /// The title shows as "Loading..." until a real title is assigned.
        /// </summary>
        private string _title = "Loading...";

        public DocumentType DocumentType
        {
            get { return _documentType; }
            private set
            {
                _documentType = value;
                OnPropertyChanged("DocumentType");
            }
        }

        public string Url
        {
            get { return _url; }
            set
            {
                // The stored value is the processed URL, not the raw input, so reading Url may not
                // return exactly what was set.
                _url = DocumentHelper.ProcessFdsDocumentUrl(value);
                OnPropertyChanged("Url");
                // AddressBarString and NavigationHistoryUrl derive from Url, so their bindings
                // need explicit notifications too.
                OnPropertyChanged("AddressBarString");
                OnPropertyChanged("NavigationHistoryUrl");
            }
        }

        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                OnPropertyChanged("Title");
                OnPropertyChanged("NavigationHistoryTitle");
            }
        }

        public bool IsBelreVoDoc
        {
            get { return false; }
        }

        public string AddressBarString
        {
            get { return Url; }
        }

        public string NavigationHistoryUrl
        {
            get { return Url; }
        }

        public string NavigationHistoryTitle
        {
            // An empty or whitespace title gives "", and any other title gives " - Title" ready to
            // append; for "Docs" that is " - Docs".
            get
            {
                // Title must be non empty in mutable case
                return string.IsNullOrWhiteSpace(Title) ? "" : " - " + Title;
            }
        }

        public bool IsLocal
        {
            get { return DocumentHelper.IsLocalFilePath(Url); }
        }

        public string OldSdmCompatibleUrl
        {
            get
            {
                // A file URI converts to a plain local path. Web URLs, and strings that are not
                // valid URIs, come back unchanged.
                try
                {
                    var uri = new Uri(Url);
                    return uri.IsFile ? uri.LocalPath : Url;
                }
                catch (Exception e)
                {
                    Logger.LogDebug("Failed to get Uri from url.", e);
                    return Url;
                }
            }
        }

        public IDocumentDefinition GetCopy()
        {
            return new MutableDocumentDefinition(this);
        }

        public MutableDocumentDefinition(DocumentType type, string url)
        {
            DocumentType = type;
            Url          = url;
        }

        /// <summary>
        /// Creates an instance of <see cref="MutableDocumentDefinition"/> based on the URL provided
        /// </summary>
        /// <param name="url"></param>
        /// <remarks>Not to be used to create instances usable within the BelreVo network as the type
        /// is blindly derived (meaning ignoring origin of URL, <see cref="DocumentType.Html"/> is
        /// returned if the doc <b>type cannot be derived from the url</b>). Use if URL is <b>NOT</b> pointing 
        /// to a BelreVo source</remarks>
        public MutableDocumentDefinition(string url)
        {
            DocumentType type = DocumentHelper.GetDocTypeFromUrl(url);
            DocumentType = type;
            Url          = url;
        }

        /// <summary>
        /// This copies the backing fields directly, so the URL is not processed again and no change
        /// events fire.
        /// </summary>
        public MutableDocumentDefinition(IDocumentDefinition definition)
        {
            _documentType = definition.DocumentType;
            _url = definition.Url;
            _title = definition.Title;
        }

        public MutableDocumentDefinition()
        {
        }
    }
}
