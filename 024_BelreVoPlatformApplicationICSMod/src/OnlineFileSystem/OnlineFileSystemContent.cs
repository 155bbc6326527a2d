/*
 * Owns the root folders of the online file tree and sends directory change events to them. The
 * constructor subscribes to IDocumentInfoManager.DirectoryChanged, builds the root paths from the
 * public chart location and the user's writable online directories, queues fetch jobs for them,
 * and makes an unloaded OnlineDirectoryInfo for each one. Change events are scheduled onto the
 * model thread through ICoordinator and then passed to the first root that matches. Dispose
 * removes the subscription on the model thread and disposes every root.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;
 using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.OnlineFileSystem
{
    public class OnlineFileSystemContent : IAsyncRequestForData, INotifyPropertyChangedWithData, IDisposable
    {
        private readonly List<OnlineDirectoryInfo> _rootDirectories;
        private readonly IServiceProvider _service;

        public List<OnlineDirectoryInfo> RootDirectories
        {
            get { return _rootDirectories; }
        }

        public OnlineFileSystemContent(IServiceProvider service)
        {
            _service = service;
            _rootDirectories = new List<OnlineDirectoryInfo>();
            // Subscribing here ties this object to the document info manager until Dispose removes
            // the handler.
            _service.GetServiceOrThrow<IDocumentInfoManager>().DirectoryChanged += OnOnlineDirectoryChanged;

            FilePathInfo publicDirPath;
            GuiPath.TryParseFilePathInfo("Ics_charts:", out publicDirPath);

            // Access to resource manager is only allowed in UI thread. Get the FilePathInfo first
            var resourceManager = _service.GetServiceOrThrow<IStaticResourceManager>();
            // Reverse the order since QueueFoldersFetchJobs handles response in the reverse order
            // When all fetches fail, the root paths still make it in the same order as in the parameter list.
            var paths = new List<FilePathInfo> { publicDirPath }
                .Union(User.GetWritableOnlineDirectories(resourceManager)).Reverse();
            // Fetch jobs and root entries use the same reversed sequence, so the roots end up in
            // the order the existing comments explain.
            _service.GetServiceOrThrow<IDocumentInfoManager>().QueueFoldersFetchJobs(paths, false);
            foreach (var path in paths)
            {
                OnlineDirectoryInfo directory = new OnlineDirectoryInfo(_service, path);
                _rootDirectories.Add(directory);
            }
        }


        public void OnOnlineDirectoryChanged(object sender, DirectoryChangedEventArgs e)
        {
            // The event can come from any thread; the change is applied only inside the scheduled
            // action on the model thread.
            _service.GetService<ICoordinator>().ScheduleOnModel(
                () => ApplyDirectoryChanges(e.DirectoryChanged));
        }

        private void ApplyDirectoryChanges(FolderContentChanged changes)
        {
            foreach (var drt in RootDirectories)
            {
                // Only the first root for which IsSubPath matches gets the change, and it walks
                // further down by itself.
                if (FilePathInfo.IsSubPath(drt.GuiFilePathInfo, changes.FolderPath))
                {
                    drt.ApplyDirectoryChanges(changes);
                    break;
                }
            }
        }

        #region IAsyncRequestForData
        public void RequestForCopyOfData(string prop)
        {
            // Only "Children" is answered, with a list copy so listeners do not hold the live root
            // list.
            if (prop == "Children")
            {
                OnPropertyChanged(prop, RootDirectories.ToList());
            }
        }

        #endregion

        public event EventHandler<PropertyChangedWithDataEventArgs> PropertyChangedWithData;
        protected void OnPropertyChanged(string property, object data)
        {
            // The handler is copied to a local before the null check, so a subscriber that
            // unsubscribes between the check and the call does not lead to a null invocation.
            var handler = PropertyChangedWithData;
            if (handler != null)
            {
                handler(this, new PropertyChangedWithDataEventArgs(property, data));
            }
        }

        #region IDisposable

        private bool IsDisposed { get; set; }

        public void Dispose()
        {
            if (IsDisposed)
            {
                return;
            }
            // Unsubscribing is scheduled on the model thread, while the roots below are disposed
            // at once.
            _service.GetService<ICoordinator>().ScheduleOnModel(() =>
            {
                _service.GetServiceOrThrow<IDocumentInfoManager>().DirectoryChanged -= OnOnlineDirectoryChanged;
            });

            if (RootDirectories != null)
            {
                foreach (var directory in RootDirectories)
                {
                    directory.Dispose();
                }
            }
            IsDisposed = true;
        }

        #endregion
    }
}
