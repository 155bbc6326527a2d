/*
 * Declares a folder-content service: callers queue fetches for many paths or read one folder's
 * contents, each with a cache-invalidation flag, and can subscribe to directory-change
 * notifications.
 */
using BelreVo.Platform.Application.ICS.IO;
using log4net;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Platform.Application.ICS.Model.DocumentInfoCache
{
    public interface IDocumentInfoManager
    {
        event EventHandler<DirectoryChangedEventArgs> DirectoryChanged;

        void QueueFoldersFetchJobs(IEnumerable<FilePathInfo> paths, bool invalidCache, bool invalidChildren = false);

        FolderContent GetFolderContents(FilePathInfo path, bool invalidateCache);
    }
}
