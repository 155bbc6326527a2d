/*
 * Holds a document's title, address and description as bindable properties, and raises a change
 * notification on each set. An instance can be built empty, copied from another signature, or
 * derived from a document definition. GetCopy is the virtual copy path, so subclasses can return
 * copies of their own runtime type.
 */
using System;
using System.IO;
using BelreVo.SDM.WPF.ViewModels;

namespace BelreVo.SDM.WPF.Model.General
{
    public class DocumentSignature : ViewModelBase
    {
        private string _title;
        private string _url;
        private string _description;

        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                OnPropertyChanged("Title");
            }
        }

        public string Url
        {
            get { return _url; }
            set
            {
                _url = value;
                OnPropertyChanged("Url");
            }
        }

        public string Description
        {
            get { return _description; }
            set
            {
                _description = value;
                OnPropertyChanged("Description");
            }
        }

        /// <summary>
        /// Create a copy of a DocumentSignature. GetCopy because its overridable while the other 
        /// constructors are hiding/overriding one another which is confusing.
        /// </summary>
        /// <param name="signature"></param>
        public DocumentSignature(DocumentSignature signature)
        {
            Title       = signature.Title;
            Url         = signature.Url;
            Description = signature.Description;
        }
        public DocumentSignature(){}
        public DocumentSignature(IDocumentDefinition document)
        {
            // Local documents use the file name as the title and rebuild the URL as a file URI
            // from the local path. The full path becomes the description, so a definition for
            // C:\docs\a.pdf gives the title a.pdf.
            if ( document.IsLocal )
            {
                string localPath = new Uri(document.Url).LocalPath;
                Title       = Path.GetFileName(localPath);
                Url         = "file:///" + localPath;
                Description = localPath;
            }
            else
            {
                // Remote documents show the URL as the title and keep the definition's title as
                // the description.
                Title       = document.Url;
                Url         = document.Url;
                Description = document.Title;
            }
        }

        /// <summary>
        /// This is virtual so subclasses can return their own type, as WebsiteSignature does to
        /// keep that type when FavoriteSites copies entries.
        /// </summary>
        public virtual object GetCopy()
        {
            return new DocumentSignature(this);
        }
    }
}
