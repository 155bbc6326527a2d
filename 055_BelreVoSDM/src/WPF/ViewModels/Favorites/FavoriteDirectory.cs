/*
 * Models a folder in the favorites tree, keeping its children in two typed lists, SubDirectories
 * and Files, plus a combined Nodes list for display. Every add or remove updates the typed list
 * first and Nodes second. A change to Nodes fires SaveFavoriteTree, so both lists already agree
 * when the save runs. Folders read and write themselves as XML, recursing into subfolders and
 * delegating files to FavoriteEntry. Property changes such as IsExpanded go through the base
 * OnPropertyChanged and so also trigger a save.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Xml.Linq;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Model.General;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.Favorites
{
    public class FavoriteDirectory : FavoriteTreeNode
    {
        protected virtual string RootNodeName
        {
            get { return "Directory"; }
        }

        private bool _isExpanded;
        public bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                // Goes through the base OnPropertyChanged, so expanding or collapsing a folder
                // also calls SaveFavoriteTree.
                _isExpanded = value;
                OnPropertyChanged("IsExpanded");
            }
        }

        #region Constructors

        public ObservableCollection<FavoriteEntry> Files { get; set; }
        public ObservableCollection<FavoriteDirectory> SubDirectories { get; set; }

        /// <summary>
        /// Setting Nodes here goes through its property setter and so also calls SaveFavoriteTree.
        /// The CollectionChanged handler is attached only in this constructor.
        /// </summary>
        public FavoriteDirectory(FavoriteDirectory parent) : base(parent)
        {
            Files = new ObservableCollection<FavoriteEntry>();
            SubDirectories = new ObservableCollection<FavoriteDirectory>();
            Nodes = new ObservableCollection<FavoriteTreeNode>();
            Nodes.CollectionChanged += NodesOnCollectionChanged;
        }

        public FavoriteDirectory(string title, bool inEditMode, FavoriteDirectory parent) : this(parent)
        {
            Title = title;
            IsInEditMode = inEditMode;
        }

        /// <summary>
        /// Leaves Files, SubDirectories, Nodes and Parent null and attaches no Nodes handler.
        /// </summary>
        public FavoriteDirectory() : base(null)
        {
        }

        #endregion Constructors

        public void AddSubDirectory(FavoriteDirectory directory)
        {
            SubDirectories.Add(directory);
            // Each new subfolder goes to index 0, so folders sit above files and the most recently
            // added folder comes first.
            Nodes.Insert(0, directory); //sub directory goes on top
        }

        /// <summary>
        /// Does not set the node's Parent, so callers must keep it in step. A node of any other
        /// type is ignored.
        /// </summary>
        public void AddFavoriteNode(FavoriteTreeNode node)
        {
            if (node is FavoriteEntry)
                AddFavoriteEntry(node as FavoriteEntry);

            if (node is FavoriteDirectory)
                AddSubDirectory(node as FavoriteDirectory);
        }

        public void AddFavoriteEntry(FavoriteEntry entry)
        {
            Files.Add(entry);
            Nodes.Add(entry);
        }

        /// <summary>
        /// The new folder points at parent but isn't added to it, so the caller must add it.
        /// </summary>
        public static FavoriteDirectory GetNewDirectory(FavoriteDirectory parent, bool shouldBeInEditMode = true)
        {
            return new FavoriteDirectory("New Folder", shouldBeInEditMode, parent);
        }

        public void RemoveFavoriteEntry(FavoriteEntry entry)
        {
            Files.Remove(entry);
            Nodes.Remove(entry);
        }

        /// <summary>
        /// Each list is checked on its own, so a folder missing from one is still removed from the
        /// other. A warning is logged in place of an exception.
        /// </summary>
        public void RemoveFavoriteDirectory(FavoriteDirectory entry)
        {
            if (!SubDirectories.Contains(entry))
                Logger.LogWarning("Parent doesn't has the entry to delete in its subdirectories.");
            else
                SubDirectories.Remove(entry);

            if (!Nodes.Contains(entry))
                Logger.LogWarning("Parent doesn't has the entry to delete in its nodes.");
            else
                Nodes.Remove(entry);
        }

        public override void OpenInNewTab()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesDirectoryOpenInNewTab);
            IEnumerable<IDocumentDefinition> allFiles = GetAllChildrenDocumentDefinitions();
            OpenUrlsInNewTab(allFiles);
        }

        public override void OpenInNewWindow()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesDirectoryOpenInNewWindow);
            OpenUrlsInNewWindow(GetAllChildrenDocumentDefinitions());
        }

        public override void Delete()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesDirectoryDelete);
            // The parent's Nodes change triggers the save. Parent is then cleared without any
            // notification.
            Parent.RemoveFavoriteDirectory(this);
            Parent = null;
        }

        public override void Edit()
        {
            UsageLogger.Log(SdmUsageEvent.FavoritesDirectoryEdit);
            IsInEditMode = true;
        }

        /// <summary>
        /// Checks ancestry at any depth, not only direct children, and is false for the folder
        /// itself. With A holding B holding C, A.IsParentOf(C) misses in A's own list, recurses
        /// into B and finds C there.
        /// </summary>
        public bool IsParentOf(FavoriteDirectory target)
        {
            if (this == target)
                return false;

            if (SubDirectories.Contains(target))
                return true;

            foreach (FavoriteDirectory directory in SubDirectories)
            {
                if (directory.IsParentOf(target))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Children are collapsed before this folder, and each IsExpanded set triggers its own save
        /// attempt.
        /// </summary>
        public void CollapseAll()
        {
            foreach (FavoriteDirectory directory in SubDirectories)
            {
                directory.CollapseAll();
            }
            IsExpanded = false;
        }

        public void ExpandAll()
        {
            foreach (FavoriteDirectory directory in SubDirectories)
            {
                directory.ExpandAll();
            }
            IsExpanded = true;
        }

        #region Implementation Specific To FavoriteDirectory

        protected override System.Windows.Media.Imaging.BitmapImage LoadIcon()
        {
            return FavoriteIconResources.Instance.GetIcon("folder");
        }

        /// <summary>
        /// Collects depth first, subfolders before this folder's own files. A folder with subfolder
        /// S holding s1 and its own file f1 yields s1, then f1. GetDocumentDefinition may fill in
        /// an entry's Type along the way.
        /// </summary>
        private IEnumerable<IDocumentDefinition> GetAllChildrenDocumentDefinitions()
        {
            var allFiles = new List<IDocumentDefinition>();
            foreach (FavoriteDirectory subDir in SubDirectories)
            {
                allFiles.AddRange(subDir.GetAllChildrenDocumentDefinitions());
            }
            allFiles.AddRange(Files.Select(file => file.GetDocumentDefinition()));
            return allFiles;
        }

        /// <summary>
        /// builds a FavoriteDirectory from an xml element.
        /// </summary>
        public static FavoriteDirectory FromXmlElement(XElement xml, FavoriteDirectory parent)
        {
            var dir = new FavoriteDirectory(parent);

            XElement directoryName = xml.Element("name");
            // A missing name element leaves Title null.
            if (directoryName != null)
                dir.Title = directoryName.Value;

            dir.FillSubNodesFromXmlElement(xml);

            return dir;
        }

        protected void FillSubNodesFromXmlElement(XElement xml)
        {
            // All Directory children are read before any File children, whatever their order in
            // the XML; this matches the order ToXmlElement writes. They are appended rather than
            // inserted at index 0, so loaded folders keep their document order.
            foreach (XElement directory in xml.Elements("Directory"))
            {
                FavoriteDirectory subDirectory = FromXmlElement(directory, this);
                SubDirectories.Add(subDirectory);
                Nodes.Add(subDirectory);
            }

            foreach (XElement file in xml.Elements("File"))
            {
                FavoriteEntry entry = FavoriteEntry.FromXmlElement(file, this);
                Files.Add(entry);
                Nodes.Add(entry);
            }
        }

        /// <summary>
        /// turns FavoriteDirectory into an xml element.
        /// </summary>
        public XElement ToXmlElement()
        {
            // RootNodeName is virtual, so a subclass can change the outer element name, and nested
            // folders use their own.
            var directoryElement = new XElement(RootNodeName);

            directoryElement.Add(new XElement("name", Title));

            foreach (FavoriteDirectory directory in SubDirectories)
            {
                directoryElement.Add(directory.ToXmlElement());
            }

            foreach (FavoriteEntry file in Files)
            {
                directoryElement.Add(file.ToXmlElement());
            }

            return directoryElement;
        }

        #region EventHandlers

        protected virtual void NodesOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            SaveFavoriteTree();
        }

        #endregion EventHandlers

        #endregion Implementation Specific To FavoriteDirectory
    }

}
