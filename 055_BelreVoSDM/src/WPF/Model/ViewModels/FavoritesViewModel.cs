/*
 * Root of the favorites tree: a FavoriteDirectory built with a null parent. It owns the two
 * side-panel context menus, exposes the open and add-folder commands, and converts the tree to and
 * from XML. Saving writes one XML string to an online settings value. Loading reads either that
 * value or a Favorites.xml file under a settings directory, and each public loader returns an
 * empty tree instead of throwing. Changes to the Nodes collection raise AnyEntries and
 * AnyDirectories so bound views refresh.
 */
#region

using System;
using System.Collections.Specialized;
using System.IO;
using System.Xml.Linq;
using EvtaTra.Utilities;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.SDM.WPF.Model.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using ContextMenuSeparator = BelreVo.SDM.WPF.ViewModels.ContextMenu.ContextMenuSeperator;

#endregion

namespace BelreVo.SDM.WPF.Model.ViewModels
{
    public class FavoritesViewModel : FavoriteDirectory
    {

        #region members

        /// <summary>
        /// Cache for the file path; filled on the first read of DefaultXmlLocation and reused after
        /// that.
        /// </summary>
        private static string _defaultXmlLocation;
        /// <summary>
        /// The same value name is used by SaveFavorites and FromDefaultSdmFavoritesOnlineLocation,
        /// so both must keep it in step.
        /// </summary>
        private static string _favoritesValueName = "FavoriteBookMarks";

        /// <summary>
        /// Static and shared by all instances; raised only while FromXmlString builds and fills a
        /// tree, and reset in its finally block.
        /// </summary>
        public static bool IsConstructing;

        private FavoriteInSidePanelContextMenu _favoriteInSidePanelContextMenu = new FavoriteInSidePanelContextMenu();
        private AddToFavoritePanelContextMenu _addToFavoritePanelContextMenu = new AddToFavoritePanelContextMenu();
        #endregion

        #region constructors

        public FavoritesViewModel() : base(null)
        {
            // Subscribing here lets NodesOnCollectionChanged raise the Any* property changes for
            // every later add or remove.
            Nodes.CollectionChanged += NodesOnCollectionChanged;
        }

        #endregion

        #region properties

        /// <summary>
        /// FromXmlString looks up the top element by this name, so XML whose root has another name
        /// loads as an empty tree.
        /// </summary>
        protected override string RootNodeName => "FavoritesTree";

        public static string DefaultXmlLocation
        {
            get
            {
                // The first read has side effects: it resolves the settings directory and creates
                // it on disk if missing.
                if (string.IsNullOrEmpty(_defaultXmlLocation))
                {
                    var customDir = new FDSFileLocationsClass().getFileLocationsDirectory("BelreVoDir");

                    // The path is built by plain concatenation, so customDir must end with a
                    // separator: "C:\X\" gives "C:\X\RalroMex\Settings\", while "C:\X" would run
                    // the names together.
                    var parentDir = $"{customDir}RalroMex\\Settings\\";

                    if (!Directory.Exists(parentDir))
                    {
                        Directory.CreateDirectory(parentDir);
                    }

                    _defaultXmlLocation = $"{parentDir}Favorites.xml";
                }

                return _defaultXmlLocation;
            }
        }

        /// <summary>
        /// Whether the favorites collection has any entries in it or not
        /// </summary>
        public bool AnyEntries
        {
            get { return Nodes.Count > 0; }
        }

        public bool AnyDirectories
        {
            get { return SubDirectories.Count > 0; }
        }

        #region Commands
        /// <summary>
        /// Command for opening a favorite entry
        /// </summary>
        public System.Windows.Input.ICommand OpenFavoriteEntryCommand => AppEnvironment.Instance.GetTopSdmWindowViewModel().OpenFavoriteEntryInNewTabCommand;

        /// <summary>
        /// Command for adding a favorite folder
        /// </summary>
        public System.Windows.Input.ICommand AddFavoriteFolderCommand => new DMUtilities.RelayCommand(AddFavoriteFolderImpl);
        #endregion Commands

        public FavoriteInSidePanelContextMenu FavoriteInSidePanelContextMenu
        { 
            // The setters raise change notifications so views bound to these menus pick up a
            // replaced instance.
            get { return _favoriteInSidePanelContextMenu;}
            set
            {
                _favoriteInSidePanelContextMenu = value;
                OnPropertyChanged(nameof(FavoriteInSidePanelContextMenu));
            }
        }

        public AddToFavoritePanelContextMenu AddToFavoritePanelContextMenu
        {
            get { return _addToFavoritePanelContextMenu; }
            set
            {
                _addToFavoritePanelContextMenu = value;
                OnPropertyChanged(nameof(AddToFavoritePanelContextMenu));
            }
        }

        #endregion

        #region methods
        private void AddFavoriteFolderImpl(object o)
        {
            // A null or non-directory argument adds the folder under this root; the usage event is
            // logged after the folder is added.
            var selectedDir = o as FavoriteDirectory;

            if (selectedDir == null)
            {
                AddSubDirectory(GetNewDirectory(this, true));
            }
            else
            {
                selectedDir.AddSubDirectory(GetNewDirectory(selectedDir, true));
            }
            UsageLogger.Log(SdmUsageEvent.SidePanelAddNewFolder);
        }

        #region Write to file
        /// <summary>
        /// Saves the current favorites list to the online settings
        /// </summary>
        public void SaveFavorites()
        {
           
            // The whole tree is serialized into one string, which replaces the stored value each
            // time.
            var xDoc = new XDocument();
            xDoc.Add(ToXmlElement());

            // Saving goes only to the online settings value, never to DefaultXmlLocation, which is
            // only read.
            SettingsWrapper.Online.SetStringValue("RalroMex/SourceDocumentManager", _favoritesValueName, xDoc.ToString());
        }
        #endregion

        #region Reading from file
        /// <summary>
        /// Returns the favorites from the default sdm favorites file location or an empty collection if it doesn't exist
        /// </summary>
        public static FavoritesViewModel FromDefaultSdmFavoritesFileLocation()
        {
            try
            {
                // Reading DefaultXmlLocation can throw while creating the directory; that is
                // caught here, and FromXmlFile already catches read and parse failures.
                return FromXmlFile(DefaultXmlLocation);
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to load Favorites from default location", ex);
                return new FavoritesViewModel();
            }
        }

        public static FavoritesViewModel FromDefaultSdmFavoritesOnlineLocation()
        {
            try
            {
                // A missing value defaults to an empty string, which FromXmlString turns into an
                // empty tree.
                return FromXmlString(SettingsWrapper.Online.GetStringValue("RalroMex/SourceDocumentManager", _favoritesValueName, string.Empty));
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to load Favorites from Online location", ex);
                return new FavoritesViewModel();
            }
        }

        /// <summary>
        /// Returns a new instance of FavoritesViewModel populated from the given xml string
        /// </summary>
        private static FavoritesViewModel FromXmlString(string xml)
        {
            try
            {
                // Raised before the tree is built; the finally block clears it even when Parse
                // throws on malformed XML.
                IsConstructing = true;
                var dir = new FavoritesViewModel();

                if (!string.IsNullOrWhiteSpace(xml))
                {
                    // Malformed XML throws here and reaches the public caller, which logs it and
                    // returns an empty tree.
                    var node = XDocument.Parse(xml).Element(dir.RootNodeName);

                    if (node != null)
                    {
                        dir.FillSubNodesFromXmlElement(node);
                    }
                }

                return dir;
            }
            finally
            {
                IsConstructing = false;
            }
        }

        /// <summary>
        /// Returns a new instance of FavoritesViewModel populated from the given xml file
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        public static FavoritesViewModel FromXmlFile(string path)
        {
            try
            {
                // A missing or unreadable file throws inside ReadAllText and ends in the catch
                // below with an empty tree.
                return FromXmlString(File.ReadAllText(path));
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to load Favorites from location: " + path, ex);
                return new FavoritesViewModel();
            }
        }
        #endregion

        protected override void NodesOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs notifyCollectionChangedEventArgs)
        {
            // The base handling runs first, so AnyEntries and AnyDirectories are raised only after
            // it has processed the change.
            base.NodesOnCollectionChanged(sender, notifyCollectionChangedEventArgs);

            OnPropertyChanged(nameof(AnyEntries));
            OnPropertyChanged(nameof(AnyDirectories));
        }

        #endregion
    }
}
