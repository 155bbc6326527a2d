/*
 * A favorite-site entry that can be pointed at a new URL through a bound command. It then looks up
 * the site's page title in the background, and sets a flag while the lookup runs. The flag is kept
 * out of both JSON and XML serialization, and the command is kept out of JSON.
 */
using BelreVo.SDM.WPF.ViewModels;
using Newtonsoft.Json;
using System.Windows.Input;
using DMUtilities;
using System.Xml.Serialization;
using SDMUtilities.Utilities;   

namespace BelreVo.SDM.WPF.Model.General
{
    public class WebsiteSignature : DocumentSignature
    {
        [JsonIgnore]
        [XmlIgnore]
        public bool IsFetchingDocumentTitle
        {
            get { return _isFetchingDocumentTitle; }
            set
            {
                _isFetchingDocumentTitle = value;
                OnPropertyChanged("IsFetchingDocumentTitle");
            }
        }

        [JsonIgnore]
        public ICommand SetUrlCommand
        {
            get { return new RelayCommand(SetToNewUrl); }
        }

        private void SetToNewUrl(object o)
        {
            string newUrl = o.ToString();
            // When the URL changes, the title and description are reset to it, so the entry shows
            // something until the lookup returns.
            if ( newUrl != Url )
            {
                Title       = newUrl;
                Description = newUrl;
                Url         = newUrl;
            }

            // Empty input clears the fields but starts no lookup.
            if ( string.IsNullOrEmpty(newUrl) )
            {
                return;
            }

            IsFetchingDocumentTitle = true;
            DocumentHelper.GetWebsiteTitleAsync(newUrl, 
                s =>
                {
                    // An empty fetched title falls back to Url as it reads when the callback runs,
                    // not necessarily the URL that started the lookup.
                    Title = string.IsNullOrEmpty(s) ? Url : s;
                    IsFetchingDocumentTitle = false;
                });
        }

        /// <summary>
        /// Returns a WebsiteSignature, so the cast in FavoriteSites.GetCopy and ReloadFrom keeps
        /// every entry.
        /// </summary>
        public override object GetCopy()
        {
            return new WebsiteSignature(this);
        }

        private bool _isFetchingDocumentTitle;

        /// <summary>
        /// Create a copy of a WebsiteSignature. GetCopy because its overridable while the other 
        /// constructors are hiding/overriding one another which is confusing.
        /// </summary>
        /// <param name="signature"></param>
        public WebsiteSignature(WebsiteSignature signature) : base(signature) {}

        public WebsiteSignature() {}
    }
}
