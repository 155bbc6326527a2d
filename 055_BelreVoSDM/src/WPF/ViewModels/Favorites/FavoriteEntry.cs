/*
 * Models a single favorite that points at a document by URL, with a title, a document type and an
 * online flag. Each property change goes through the base OnPropertyChanged and so triggers a save
 * of the favorites tree. For opening, the entry turns itself into an IDocumentDefinition, filling
 * in an unspecified type from the URL. It also reads and writes the File XML element that
 * FavoriteDirectory nests inside folders.
 */
using System;
using System.Linq;
using System.Windows;
using System.Xml.Linq;
using DMUtilities;
using BelreVo.SDM.WPF.Controls;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Model.ViewModels;

namespace BelreVo.SDM.WPF.ViewModels.Favorites
{
    public class FavoriteEntry : FavoriteTreeNode
    {
        private const string RootNodeName = "File";

        public string Url
        {
            get { return _url; }
            set
            {
                _url = value;
                OnPropertyChanged("Url");
            }
        }

        public SDMUtilities.Models.DocumentType Type
        {
            get { return _type; }
            set
            {
                _type = value;
                OnPropertyChanged("Type");
            }
        }

        public bool IsOnlineDocument
        {
            get { return _isOnlineDocument; }
            set
            {
                _isOnlineDocument = value;
                OnPropertyChanged("IsOnlineDocument");
            }
        }

        #region Constructor

        private bool _isOnlineDocument;

        private DocumentType _type;
        private string _url;

        public FavoriteEntry(FavoriteDirectory parent) : base(parent)
        {
        }

        public FavoriteEntry() : base(null)
        {
        }

        /// <summary>
        /// Builds and returns a new FavoriteEntry
        /// </summary>
        public static FavoriteEntry CreateFavoriteEntry(FavoriteDirectory parent, string title, IDocumentDefinition docDefn)
        {
            // Copies the definition's fields. The entry points at parent but is not added to its
            // lists.
            return new FavoriteEntry(parent)
            {
                Title = title,
                Url = docDefn.Url,
                IsOnlineDocument = docDefn.IsBelreVoDoc,
                Type = docDefn.DocumentType,
            };
        }

        #endregion Constructor

        public override void Edit()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesEntryEdit);
            SdmWindowViewModel viewModel = AppEnvironment.Instance.GetTopSdmWindowViewModel();
            SdmMainWindow window = AppEnvironment.Instance.GetWindowFromViewModel(viewModel);

            // ShowDialog is modal, so Edit returns only after the dialog closes. The window of the
            // topmost SDM view model is passed to the dialog.
            var dialog = new EditFavoriteEntryWindow(this, window);
            dialog.ShowDialog();
        }

        public override void OpenInNewTab()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesEntryOpenInNewTab);
            OpenUrlsInNewTab(new[] {GetDocumentDefinition()});
        }

        public override void OpenInNewWindow()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesEntryOpenInNewWindow);
            OpenUrlsInNewWindow(new[] { GetDocumentDefinition() });
        }

        public override void Delete()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesEntryDelete);
            // Removes this entry from the parent's Files and Nodes, then clears Parent without
            // notification.
            Parent.RemoveFavoriteEntry(this);
            Parent = null;
        }

        public FavoriteTreeNode GetCopy()
        {
            // Copies type, title, URL and online flag under the same parent. The copy is not added
            // to the parent, and edit mode and icon are not copied.
            return new FavoriteEntry(Parent)
            {
                Type = Type,
                Title = Title,
                Url = Url,
                IsOnlineDocument = IsOnlineDocument,
            };
        }

        public IDocumentDefinition GetDocumentDefinition()
        {
            // Online entries always yield an immutable definition carrying the title. An
            // unspecified type is first derived from the URL and stored back, which also triggers
            // a save.
            if (IsOnlineDocument)
            {
                if (Type == DocumentType.Unspecified)
                    Type = DocumentHelper.GetDocTypeFromUrl(Url);
                return new ImmutableDocumentDefinition(Title, Url, Type);
            }

            // Local files nornmally shouldn't have DocType=Unspecified, but there's nothing stopping a user from editing it to make it so.
            // So we need to try guessing. For lucky users, this should be the same as what the original plugin (or a previous session) deduced.
            if (Type == DocumentType.Unspecified)
            {
                // A local entry whose URL points to an online location is treated like an online
                // one. Otherwise the guessed type is kept and a mutable definition without the
                // title is returned.
                if (DocumentHelper.IsUrlPointingToBelreVoOnlineLocation(Url))
                {
                    Type = DocumentHelper.GetDocTypeFromUrl(Url);
                    return new ImmutableDocumentDefinition(Title, Url, Type);
                }
                Type = DocumentHelper.GetDocTypeFromUrl(Url);
            }
            return new MutableDocumentDefinition(Type, Url);
        }

        protected override System.Windows.Media.Imaging.BitmapImage LoadIcon()
        {
            return FavoriteIconResources.Instance.GetIcon("file");
        }

        public XElement ToXmlElement()
        {
            var fileElement = new XElement(RootNodeName);

            fileElement.Add(new XElement("name", Title));
            fileElement.Add(new XElement("url", Url));
            // The enum is written by name and the flag as true or false, which FromXmlElement
            // parses back.
            fileElement.Add(new XElement("type", Type));
            fileElement.Add(new XElement("isOnlineDocument", IsOnlineDocument));

            return fileElement;
        }

        #region Deserialization from Xml

        private static bool IsFavoriteEntryFdstp2Link(FavoriteEntry entry)
        {
            // Matches the fdstp2 prefix in any case, e.g. a URL starting with FDSTP2.
            return entry.Url.StartsWith("fdstp2", StringComparison.OrdinalIgnoreCase);
        }

        public static FavoriteEntry FromXmlElement(XElement xml, FavoriteDirectory parent)
        {
            var favoriteEntry = new FavoriteEntry(parent);

            XElement fileName = xml.Element("name");
            // A File element without name or url gives null in place of an entry.
            if (fileName == null)
                return null;
            favoriteEntry.Title = fileName.Value;

            XElement fileUrl = xml.Element("url");
            if (fileUrl == null)
                return null;
            favoriteEntry.Url = fileUrl.Value;

            var isOnlineDocument = false;
            XElement onlineElement = xml.Element("isOnlineDocument");
            if (onlineElement != null)
                bool.TryParse(onlineElement.Value, out isOnlineDocument);
            // A URL with the fdstp2 prefix is marked online even when the stored flag says false.
            favoriteEntry.IsOnlineDocument = isOnlineDocument || IsFavoriteEntryFdstp2Link(favoriteEntry);

            DocumentType fileType = DocumentType.Unspecified;
            XElement typeElement = xml.Element("type");
            if (typeElement != null)
                Enum.TryParse(typeElement.Value, out fileType);

            // Only online entries get a type from the URL here. Local ones keep Unspecified until
            // GetDocumentDefinition guesses it.
            if (fileType == DocumentType.Unspecified && favoriteEntry.IsOnlineDocument)
                fileType = DocumentHelper.GetDocTypeFromUrl(favoriteEntry.Url);

            favoriteEntry.Type = fileType;

            return favoriteEntry;
        }

        #endregion Deserialization from Xml
    }
}
