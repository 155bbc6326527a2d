/*
 * Folder listings from an online document service are fetched, cached and compared here.
 * DocumentInfoManager is a process-wide instance that passes fetch requests to a
 * DocumentInfoFetcherCacheManager built over FetchFolderContentsDao, and re-raises that cache's
 * update notifications as its own DirectoryChanged event under a lock. The DAO sends a ListRequest
 * through one of two protocol factories, chosen by a registry flag, and wraps a successful
 * response in a FolderContent, which groups files by signature and keeps the listed subfolders.
 * FolderContentChanged compares two FolderContent snapshots and reports added, removed and changed
 * files and added and removed folders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Core.Registry;

namespace BelreVo.Platform.Application.ICS.Model.DocumentInfoCache
{
    public sealed class DocumentInfoManager : IDocumentInfoManager
    {
        /// <summary>
        /// The shared instance is built eagerly with the default DAO, but the public constructor
        /// still lets other instances use a different DAO.
        /// </summary>
        private static readonly DocumentInfoManager _instance = new DocumentInfoManager(new FetchFolderContentsDao());

        #region PrivateMembers
        /// <summary>
        /// Guards subscribing, unsubscribing and raising, so the handler list cannot change while
        /// handlers run.
        /// </summary>
        private readonly object _lockDirectoryChanged;
        private readonly DocumentInfoFetcherCacheManager _fetcherCacheMan;

        private const string _envirmentVar = "ICS_DOCUMENT_INFO_MANAGER_SLEEP_TIME";

        /// <summary>
        /// Reads a user-level environment variable in milliseconds: "250" yields 250 ms, and a
        /// missing or non-numeric value yields 5 seconds.
        /// </summary>
        private static TimeSpan TimeToSleep
        {
            get
            {
                int milSeconds;
                if (int.TryParse(Environment.GetEnvironmentVariable(_envirmentVar,
                    EnvironmentVariableTarget.User), out milSeconds))
                {
                    return TimeSpan.FromMilliseconds(milSeconds);
                }
                return TimeSpan.FromSeconds(5);
            }
        }

        private event EventHandler<DirectoryChangedEventArgs> _directoryChanged;
        
        #endregion

        #region PublicMembers

        public event EventHandler<DirectoryChangedEventArgs> DirectoryChanged
        {
            add { lock (_lockDirectoryChanged) { _directoryChanged += value; } }
            remove { lock (_lockDirectoryChanged) { _directoryChanged -= value; } }
        }

        /// <summary>
        /// Handlers run while the lock is held, so a subscribe from another thread waits until they
        /// finish. An exception from one handler stops the later handlers and reaches the cache
        /// manager that raised it.
        /// </summary>
        public void RaiseDirectoryUpdated(FolderContentChanged changes)
        {
            lock (_lockDirectoryChanged)
            {
                var temp = _directoryChanged;
                if (temp != null)
                    temp(this, new DirectoryChangedEventArgs(changes));
            }
        }

        public static DocumentInfoManager Instance { get { return _instance; } }

        #endregion

        #region Constructors

        public DocumentInfoManager(IFetchDao<FilePathInfo, FolderContent> dao)
            : base()
        {
            // Must be set before the subscription below, because a notification arriving through
            // RaiseDirectoryUpdated locks on this object.
            _lockDirectoryChanged = new object();
            
            _fetcherCacheMan = new DocumentInfoFetcherCacheManager(dao, TimeSpan.FromSeconds(-1));
            // Ties the cache's change notifications to this manager's DirectoryChanged event.
            _fetcherCacheMan.NotifyDirectoryUpdated += this.RaiseDirectoryUpdated; 

            FilePathInfo resultPath;
            GuiPath.TryParseFilePathInfo("Ics_charts:", out resultPath);
        }

        #endregion

        #region Methods

        public void QueueFoldersFetchJobs(IEnumerable<FilePathInfo> paths, bool invalidCache, bool invalidChildren = false)
        {
            Contract.Requires(paths != null, "paths != null");
            // Both invalidation flags are forwarded unchanged; the cache manager decides what they
            // clear and when the jobs run.
            _fetcherCacheMan.QueueFetchJobs(paths, invalidCache, invalidChildren);
        }

        /// <summary>
        /// Directory contents of the directory passed.
        /// </summary>
        public FolderContent GetFolderContents(FilePathInfo path, bool invalidateCache)
        {
            // The result comes from the cache manager, which refreshes the entry when
            // invalidateCache is set.
            var result = _fetcherCacheMan.GetData(path, invalidateCache);

            Contract.Ensures(result != null, "Contract.Result<FolderContent>() != null");
            return result;
        }

        #endregion
    }
    #region Fetchers

    /// <summary>
    /// This class is used to fetch directory details from ICS Service
    /// </summary>
    public class FetchFolderContentsDao : IFetchDao<FilePathInfo, FolderContent>
    {
        #region Methods

        /// <summary>
        /// Returns null when the service reports a status other than Success, and throws when given
        /// the empty path.
        /// </summary>
        public FolderContent DoFetch(FilePathInfo path)
        {
            //insure valid file path
            if (path.Equals(FilePathInfo.Empty))
            {
                throw new ArgumentException("FilePathInfo");
            }

            var request = new ListRequest();
            request.Directory = path;
            request.Type = ListRequestType.ChartsChartlists;

            // The two branches build the same request and wrap the response the same way; only the
            // protocol factory differs.
            if (RegistryAccessor.Instance.LhpTorvozoConnection == true)
            {
                var torvozoFactory = new IcsServiceTorvozoProtocolFactory(new DefaultLoggingService());
                var response = torvozoFactory.CreateProtocol<ListAllDocResponse>().Execute(request);
                if (response.Status == IcsServiceStatus.Success)
                {
                    return new FolderContent(path, response);
                }
            }
            else
            {
                var factory = new IcsServiceProtocolFactory(new DefaultLoggingService());
                var response = factory.CreateProtocol<ListAllDocResponse>().Execute(request);
                if (response.Status == IcsServiceStatus.Success)
                {
                    return new FolderContent(path, response);
                }
            }
            // Callers must handle null here, since a failed listing is not an exception.
            return null;
        }

        /// <summary>
        /// Paths are fetched one at a time, in order. A duplicate path makes Dictionary.Add throw,
        /// and an empty path makes DoFetch throw, which discards the results gathered so far. A
        /// failed fetch is stored as a null value.
        /// </summary>
        public IDictionary<FilePathInfo, FolderContent> DoFetches(IEnumerable<FilePathInfo> paths)
        {
            var dict = new Dictionary<FilePathInfo, FolderContent>();
            foreach (var path in paths)
            {
                dict.Add(path, DoFetch(path));
            }

            return dict;
        }

        #endregion
    }
    #endregion

    #region DataObjects

    [Serializable]
    public class FolderContent
    {
        #region PrivateMembers

        private readonly FilePathInfo _path = FilePathInfo.Empty;
        private List<FilePathInfo> _folders = new List<FilePathInfo>();
        /// <summary>
        /// Groups files by their parsed signature, so each key holds the files of one signature.
        /// </summary>
        private Dictionary<string, List<OnlineFileInfo>> _files =
            new Dictionary<string, List<OnlineFileInfo>>();

        #endregion

        #region PublicMembers

        public FilePathInfo Path { get { return _path; } }
        /// <summary>
        /// Returns the live list, so changes made by a caller alter this snapshot.
        /// </summary>
        public List<FilePathInfo> Folders { get { return _folders; } }

        #region Constructors

        public FolderContent(FilePathInfo path, ListAllDocResponse response)
        {
            _path = path;

            // Chartlists are read before charts, so within each signature group the chartlists
            // come first.
            ReadTemplates(response.Chartlists); 
            ReadTemplates(response.Charts);

            ReadFolders(response.Directories);
        }

        public FolderContent() :
            this(FilePathInfo.Empty, new ListAllDocResponse())
        {
        }

        #endregion

        /// <summary>
        /// Each call builds a new flat list from all signature groups, so changing it does not
        /// affect this object.
        /// </summary>
        public List<OnlineFileInfo> GetAllFiles()
        {
            List<OnlineFileInfo> result = new List<OnlineFileInfo>();

            foreach (KeyValuePair<string, List<OnlineFileInfo>> keyVal in _files)
            {
                result.AddRange(keyVal.Value);
            }
            return result;
        }

        /// <summary>
        /// Returns a new object on every call, so changing one empty instance never affects
        /// another.
        /// </summary>
        public static FolderContent Empty
        {
            get
            {
                return new FolderContent();
            }
        }

        #endregion PublicMembers

        #region PrivateMethods

        private void ReadTemplates(TemplateHeader[] headers)
        {
            List<OnlineFileInfo> typeFiles;
            FilePathInfo path;

            foreach (TemplateHeader header in headers)
            {
                //if the signatures are not in perfect format, updates them.
                header.FileSignature = header.FileSignature.TrimStart('.');
                // Removes all leading dots and then adds exactly one: "..abc" and "abc" both
                // become ".abc". The response header objects are changed in place.
                header.FileSignature = "." + header.FileSignature;

                // Directory and file name are joined with no separator, so the directory must
                // supply its own. Headers that fail to parse are dropped without notice.
                if (GuiPath.TryParseFilePathInfo(header.Directory + header.FileName, header.FileSignature, out path))
                {
                    OnlineFileInfo info = new OnlineFileInfo(path, header.Description, header.Creator, header.LastModified);

                    if (!(_files.TryGetValue(path.Signature, out typeFiles)))
                    {
                        typeFiles = new List<OnlineFileInfo>();
                        _files.Add(path.Signature, typeFiles);
                    }
                    typeFiles.Add(info);
                }
            }
        }

        private void ReadFolders(OnlineDirectory[] dirs)
        {
            foreach (OnlineDirectory child in dirs)
            {
                // Empty folder paths are skipped, but duplicate folders are kept.
                if (!FilePathInfo.IsPathEmpty(child.FolderPath))
                {
                    _folders.Add(child.FolderPath);
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Used for a return type of changes in Cache update
    /// </summary>
    public class FolderContentChanged
    {
        private readonly FilePathInfo _folderPath;
        private readonly List<OnlineFileInfo> _filesAdded = new List<OnlineFileInfo>();
        private readonly List<OnlineFileInfo> _filesRemoved = new List<OnlineFileInfo>();
        private readonly List<OnlineFileInfo> _changed = new List<OnlineFileInfo>();
        private List<FilePathInfo> _foldersAdded = new List<FilePathInfo>();
        private List<FilePathInfo> _foldersRemoved = new List<FilePathInfo>();

        public FilePathInfo FolderPath { get { return _folderPath; } }
        public List<OnlineFileInfo> FilesAdded { get { return _filesAdded; } }
        public List<OnlineFileInfo> FilesRemoved { get { return _filesRemoved; } }
        public List<OnlineFileInfo> FilesChanged { get { return _changed; } }
        public List<FilePathInfo> FoldersAdded { get { return _foldersAdded; } }
        public List<FilePathInfo> FoldersRemoved { get { return _foldersRemoved; } }

        public FolderContentChanged(FilePathInfo path, FolderContent oldCon, FolderContent newCon)
        {
            _folderPath = path;

            // Except compares paths by FilePathInfo equality and returns distinct items. For old
            // {A, B} and new {B, C}, the added list is {C} and the removed list is {A}.
            _foldersAdded.AddRange(newCon.Folders.Except(oldCon.Folders));
            _foldersRemoved.AddRange(oldCon.Folders.Except(newCon.Folders));

            var oldFiles = oldCon.GetAllFiles();
            var newFiles = newCon.GetAllFiles();

            // A new file counts as added unless some old file has the same path, write time, owner
            // and description. The removed list below applies the same test the other way round.
            var foundFiles = newFiles
                .Where(file => !oldFiles.Any(oc => !IsDocumentChanged(file, oc)));

            _filesAdded.AddRange(foundFiles);

            foundFiles = oldFiles
                .Where(file => !newFiles.Any(oc => !IsDocumentChanged(file, oc)));

            _filesRemoved.AddRange(foundFiles);

            //finding the changed files

            int index = 0;
            // Pairs removed and added entries that share a path and moves them into the changed
            // list, keeping the new version. For example, if a.x has time t1 before and t2 after,
            // it appears in both lists, and this loop moves it to changed and takes it out of
            // both.
            while (index < _filesRemoved.Count)
            {
                var fileRemove = _filesRemoved[index];
                bool found = false;
                for (int i = 0; i < _filesAdded.Count; i++)
                {
                    var fileAdd = _filesAdded[i];
                    if (fileRemove.GuiFilePathInfo.Equals(fileAdd.GuiFilePathInfo))
                    {
                        _changed.Add(fileAdd);
                        _filesAdded.RemoveAt(i);
                        _filesRemoved.RemoveAt(index);
                        found = true;
                        break;
                    }
                }
                if (!found)
                {
                    // The index advances only when nothing matched, because RemoveAt moves the
                    // next entry into the current slot.
                    index++;
                }
            }
        }

        /// <summary>
        /// True only when all five lists are empty.
        /// </summary>
        public bool IsEmpty()
        {
            return !_filesAdded.Any() && !_filesRemoved.Any() && !_foldersAdded.Any() && !_foldersRemoved.Any() &&
                    !_changed.Any();
        }

        public bool IsDocumentChanged(OnlineFileInfo before, OnlineFileInfo after)
        {
            // Files with different paths always count as changed, which is why the queries above
            // treat "not changed" as meaning "same document".
            if (!(before.GuiFilePathInfo.Equals(after.GuiFilePathInfo)))
            {
                return true;
            }

            // Write times are compared exactly, so any difference in the timestamp marks the file
            // as changed.
            return !(before.LastWriteTimeUtc == after.LastWriteTimeUtc &&
                        before.Owner == after.Owner && before.Description == after.Description);
        }
    }

    #endregion
}
