/*
 * Holds one folder of the online file tree and fills its children on demand from
 * IDocumentInfoManager. LoadDirectoryContent fetches files and subfolders, wraps them as
 * OnlineFileInfo and unloaded OnlineDirectoryInfo items, and keys them with GenerateCompKey. Later
 * change events come in through ApplyDirectoryChanges, which walks down through loaded subfolders
 * to the folder that changed and then removes and adds entries. Each load or change raises a
 * "Children" notification with a list copy of the children.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;

namespace BelreVo.Platform.Application.ICS.Model.OnlineFileSystem
{
    public class OnlineDirectoryInfo : OnlineFileSystemItemInfo, IDisposable
    {
        /// <summary>
        /// Set only after a full load; until then change events are ignored and a request triggers
        /// a fetch.
        /// </summary>
        private bool _loaded;
        private readonly IServiceProvider _service;

        /// <summary>
        /// Keyed by GenerateCompKey, so a file and a folder never collide: folder keys start with
        /// "./" and file keys contain the signature.
        /// </summary>
        SortedDictionary<string, OnlineFileSystemItemInfo> _children = new SortedDictionary<string, OnlineFileSystemItemInfo>();
        public IEnumerable<OnlineFileSystemItemInfo> Children
        {
            get { return _children.Values; }
        }

        public OnlineDirectoryInfo(IServiceProvider service, FilePathInfo guiPathInfo)
            : base(guiPathInfo)
        {
            _service = service;
            IsDisposed = false;
        }

        private OnlineDirectoryInfo()
        { }

        public void LoadDirectoryContent(bool forceReload)
        {
            // When the folder is already loaded and no reload is asked for, nothing is fetched;
            // listeners still get a fresh copy of the children.
            if (!forceReload && _loaded)
            {
                // just need to notify
                OnPropertyChanged("Children", Children.ToList());
                return;
            }

            // A forced reload starts from an empty map; the old child objects are simply dropped
            // from it.
            _children.Clear();

            var folderContent = _service.GetServiceOrThrow<IDocumentInfoManager>().GetFolderContents(GuiFilePathInfo, false);

            var files = folderContent.GetAllFiles();
            var folders = folderContent.Folders;

            foreach (var file in files)
            {
                var key = GenerateCompKey(file.GuiFilePathInfo);
                OnlineFileInfo info = new OnlineFileInfo(file.GuiFilePathInfo, file.Description, file.Owner,
                                                         file.LastWriteTimeUtc);
                // During a full load a repeated key is an error and stops the load, so _loaded
                // stays false.
                if (_children.ContainsKey(key))
                {
                    throw new InvalidOperationException(key + "already exists");
                }
                _children.Add(key, info);
            }

            foreach (var folder in folders)
            {
                var key = GenerateCompKey(folder);
                if (_children.ContainsKey(key))
                {
                    throw new InvalidOperationException(key + "already exists");
                }
                // Subfolders start unloaded; their own contents are fetched only when they are
                // asked for.
                OnlineDirectoryInfo dir = new OnlineDirectoryInfo(_service, folder);
                _children.Add(key, dir);
            }

            _loaded = true;
            OnPropertyChanged("Children", Children.ToList());
        }

        /// <summary>
        /// Unlike the full load, a key that already exists is skipped without error, so a repeated
        /// change event adds nothing twice.
        /// </summary>
        void AddElement(OnlineFileSystemItemInfo item)
        {
            var key = GenerateCompKey(item.GuiFilePathInfo);
            if (_children.ContainsKey(key))
            {
                return;
            }
            _children.Add(key, item);
        }

        void RemoveElement(OnlineFileSystemItemInfo item)
        {
            var key = GenerateCompKey(item.GuiFilePathInfo);
            _children.Remove(key);
        }

        public void ApplyDirectoryChanges(FolderContentChanged changes)
        {
            // An unloaded folder has no children to patch; its next load reads the current state
            // anyway.
            if (!_loaded)
            {
                return;
            }

            // A change for some other folder is handed down to the first loaded child directory
            // for which IsSubPath matches, and the search stops there.
            if (!GuiPath.IsPathEquivalent(GuiFilePathInfo, changes.FolderPath))
            {
                // recursive find
                foreach (var child in Children)
                {
                    var fs = child as OnlineDirectoryInfo;
                    if (fs != null && FilePathInfo.IsSubPath(fs.GuiFilePathInfo, changes.FolderPath))
                    {
                        fs.ApplyDirectoryChanges(changes);
                        break;
                    }
                }
                return;
            }

            // Removals run before additions, so an entry that is removed and added in the same
            // change is replaced and not skipped by AddElement.
            var childrenToDel = new List<OnlineFileSystemItemInfo>();
            foreach (var item in changes.FoldersRemoved)
            {
                OnlineFileSystemItemInfo existing;
                if (!_children.TryGetValue(GenerateCompKey(item), out existing))
                {
                    continue;
                }
                childrenToDel.Add(existing);
            }

            foreach (var item in changes.FilesRemoved)
            {
                OnlineFileSystemItemInfo existing;
                if (!_children.TryGetValue(GenerateCompKey(item.GuiFilePathInfo), out existing))
                {
                    continue;
                }
                childrenToDel.Add(existing);
            }

            foreach (var item in childrenToDel)
            {
                RemoveElement(item);
            }

            // New subfolders are added unloaded, like the ones created in LoadDirectoryContent.
            foreach (var item in changes.FoldersAdded)
            {
                OnlineFileSystemItemInfo onlineDirectoryInfo = new OnlineDirectoryInfo(_service, item);
                AddElement(onlineDirectoryInfo);
            }

            foreach (var item in changes.FilesAdded)
            {
                OnlineFileSystemItemInfo child = new OnlineFileInfo(item.GuiFilePathInfo, item.Description, item.Owner,
                                                                    item.LastWriteTimeUtc);
                AddElement(child);
            }

            OnPropertyChanged("Children", Children.ToList());
        }

        /// <summary>
        /// Example: a file with Signature "S" and Name "a" gives "S/a"; a folder with an empty
        /// FolderName and Volume "V" gives "./V".
        /// </summary>
        private static string GenerateCompKey(FilePathInfo path)
        {
            if (!path.IsFolder())
            {
                return path.Signature + '/' + path.Name;
            }

            var folderName = path.FolderName;
            if (string.IsNullOrEmpty(folderName))
            {
                folderName = path.Volume;
            }

            return "./" + folderName;
        }

        #region IAsyncRequestForData
        /// <summary>
        /// The base call answers "Path". For "Children", LoadDirectoryContent already raises a
        /// Children notification, so a request produces that notification followed by this one.
        /// </summary>
        public override void RequestForCopyOfData(string prop)
        {
            base.RequestForCopyOfData(prop);

            object data = null;
            if (prop == "Children")
            {
                LoadDirectoryContent(false);
                data = Children.ToList();
            }

            if (data != null)
            {
                OnPropertyChanged(prop, data);
            }
        }
        #endregion

        #region IDisposable

        private bool IsDisposed { get; set; }

        public void Dispose()
        {
            if (IsDisposed)
            {
                return;
            }

            // Only child directories are disposed, and each one disposes its own subfolders in
            // turn; files hold nothing to release.
            foreach (var child in Children)
            {
                var childInfo = child as OnlineDirectoryInfo;
                if (childInfo != null)
                {
                    childInfo.Dispose();
                }
            }
            IsDisposed = true;
        }
        #endregion

    }
}
