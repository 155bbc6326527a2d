/*
 * Describes an online document on the BelreVo site whose type, URL and title are fixed at
 * construction. The setters on Url and Title exist for the interface but discard their values, and
 * PropertyChanged is never raised. Address-bar and history text show the URL only when a debug
 * setting allows it, and the title otherwise.
 */
using System.ComponentModel;
using SDMUtilities.Utilities;
using SDMUtilities.Models;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Encapsulates information about an attempted online document navigation 
    /// </summary>
    public class ImmutableDocumentDefinition : IDocumentDefinition
    {
        private readonly SDMUtilities.Models.DocumentType _documentType;
        private readonly string                            _url;
        private readonly string                            _title;

        public DocumentType DocumentType
        {
            get { return _documentType; }
        }

        public string Url
        {
            get { return _url; }
            // Assignments are ignored; the value can only change by building a new instance.
            set { }
        }

        public string Title
        {
            get { return _title; }
            set { }
        }

        public bool IsBelreVoDoc
        {
            // This is always true, which marks the definition as a site document for callers of
            // the interface.
            get { return true; }
        }

        public string AddressBarString
        {
            get
            {
                // With the debug flag off, the address bar shows the title instead of the raw URL.
                return DebugSettings.ShouldDisplayBelreVoDocumentUrl ? Url : Title;
            }
        }

        public string NavigationHistoryUrl
        {
            // This is empty when the debug flag is off, so history entries carry no URL text.
            get { return DebugSettings.ShouldDisplayBelreVoDocumentUrl ? Url : ""; }
        }

        public string NavigationHistoryTitle
        {
            get { return Title; }
        }

        public bool IsLocal
        {
            get { return false; }
        }

        public string OldSdmCompatibleUrl
        {
            get { return Url; }
        }

        public IDocumentDefinition GetCopy()
        {
            return new ImmutableDocumentDefinition(this);
        }


        /// <summary>
        /// Create instance (of the immutable version) with the given
        /// attributes
        /// </summary>
        /// <param name="title"></param>
        /// <param name="url"></param>
        /// <param name="documentType"></param>
        public ImmutableDocumentDefinition(string title, string url, DocumentType documentType)
        {
            // The URL is normalized here, but the copy constructor below skips this step and keeps
            // the source URL as it is.
            _url = DocumentHelper.ProcessFdsDocumentUrl(url);
            _title = title;
            _documentType = documentType;
        }

        public ImmutableDocumentDefinition(IDocumentDefinition definition)
        {
            _documentType = definition.DocumentType;
            _url = definition.Url;
            _title = definition.Title;
        }

        /// <summary>
        /// This is required by the interface and never raised, because nothing in the instance can
        /// change.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
    }
}
