/*
 * Keeps a cache of folder listings keyed by path and reacts to each freshly fetched listing, on
 * top of a priority-queue fetcher cache whose _cache and fetch methods come from the base class.
 * When a listing arrives, it is compared with the cached one. Added subfolders are queued as
 * low-priority fetches, removed ones are dropped from the cache, and subscribers to
 * NotifyDirectoryUpdated receive the difference. A folder seen for the first time queues all of
 * its subfolders instead. Callers can also refetch a whole subtree, expanded from whatever
 * children are already cached.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.DocumentInfoCache
{
    /// <summary>
    /// Event arguments that carry one folder change set, exposed read-only.
    /// </summary>
    public class DirectoryChangedEventArgs : EventArgs
    {
        private FolderContentChanged _directoryChange;

        public FolderContentChanged DirectoryChanged
        {
            get { return _directoryChange; }
        }

        public DirectoryChangedEventArgs(FolderContentChanged directoryChanged)
        {
            this._directoryChange = directoryChanged;
        }
    }


    internal class DocumentInfoFetcherCacheManager
        : PriorityQueueFetcherCacheManager<FilePathInfo, FolderContent>
    {
        public delegate void DirectoryChangeHandler(FolderContentChanged changes);
        public event DirectoryChangeHandler NotifyDirectoryUpdated;

        public void RaiseDirectoryUpdated(FolderContentChanged changes)
        {
            // The handler is copied to a local first, so a subscriber removing itself between the
            // null check and the call cannot cause a NullReferenceException; nothing is raised
            // when there are no subscribers.
            var handler = NotifyDirectoryUpdated;
            if (handler != null)
            {
                handler.Invoke(changes);
            }
        }

        public DocumentInfoFetcherCacheManager(
            IFetchDao<FilePathInfo, FolderContent> defaultDao, TimeSpan timeToSleepBetweenAsyncFetches)
            : base(defaultDao, timeToSleepBetweenAsyncFetches)
        {
        }

        //we might need to invalidate cache and refetch folders in the event that the user opens a new folder--for efficiency sake
        public void QueueFetchJobs(IEnumerable<FilePathInfo> paths, bool invalidCache, bool invalidChildren)
        {
            // With invalidChildren set, the request widens from the given paths to every
            // descendant already in the cache; either way the base overload receives the list and
            // the invalidCache flag unchanged.
            IEnumerable<FilePathInfo> foldersToCheck;
            if (invalidChildren)
            {
                foldersToCheck = AllChildrenFolders(paths);
            }
            else
            {
                foldersToCheck = paths;
            }


            QueueFetchJobs(foldersToCheck, invalidCache);
        }

        //this is to find the entire tree of children known and refetch this tree as we may have explored the children if we downloaded too many times
        private IEnumerable<FilePathInfo> AllChildrenFolders(IEnumerable<FilePathInfo> paths)
        {
            // The result starts with the input paths themselves and then appends descendants level
            // by level, so a parent comes before its children.
            var totalList = new List<FilePathInfo>();
            totalList.AddRange(paths);
            List<FilePathInfo> newFolders = new List<FilePathInfo>();

            // Only valid cache entries of the current level are expanded, and a child is followed
            // if its key exists under either flag value, so a child never fetched ends the descent
            // there. Example: A lists B and C, only B is cached, and B lists nothing cached, so
            // the result is A, B.
            foreach (var content in _cache.ReadCache(paths, CacheTypeEnum.Valid).Values)
            {

                var foldersInFolder = content.Value.Folders.
                      Where(fold => _cache.KeyExists(fold, true)
                      || _cache.KeyExists(fold, false));
                newFolders.AddRange(foldersInFolder);
            }
            // if the newFolders set is empty, we have found the tail and should break
            if (newFolders.Any())
            {
                totalList.AddRange(AllChildrenFolders(newFolders));
            }

            return totalList;
        }

        protected override void ProcessWithNewlyFetchedValue(FilePathInfo path, Invalidatable<FolderContent> newCon)
        {
            Invalidatable<FolderContent> oldContent;
            // The old value is read before the write below so the comparison sees the previous
            // listing rather than the new one.
            bool hadOldContent = _cache.TryGetFromCache(path, out oldContent, false);
            _cache.TryWriteToCache(path, newCon);

            if (hadOldContent)
            {
                var changes = new FolderContentChanged(path, oldContent.Value, newCon.Value);
                // An empty difference causes no fetches, no cache removal and no event.
                if (!changes.IsEmpty())
                {
                    if (changes.FoldersAdded.Any())
                    {
                        var listOfNewFolders = new List<FilePathInfo>();
                        foreach (var newFolder in changes.FoldersAdded)
                        {
                            listOfNewFolders.Add(newFolder);
                        }
                        // Newly appeared folders are fetched at low priority so their listings get
                        // into the cache as well.
                        FetchLowPriorityAsyncJobs(listOfNewFolders);
                    }
                    if (changes.FoldersRemoved.Any())
                    {
                        // The removed subfolders' own entries are evicted so listings of folders
                        // that no longer exist are not served from the cache.
                        _cache.RemoveFromCache(changes.FoldersRemoved);
                    }
                    RaiseDirectoryUpdated(changes);
                }
            }
            else
            {
                // With no previous listing there is nothing to compare and no event; every
                // subfolder is queued for a low-priority fetch instead.
                FetchLowPriorityAsyncJobs(newCon.Value.Folders);
            }
        }
    }
}
