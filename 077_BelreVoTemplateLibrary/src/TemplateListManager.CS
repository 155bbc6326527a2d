using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;

namespace BelreVo.TemplateLibrary
{
    using System;

    internal class TemplateListManager
    {
        internal enum Timeout
        {
            Offline,
            Short,
            Infinite
        }

        public class Constants
        {
            public const uint ShortTimeoutInMs = 500;

            public const string DefaultXmlMenu =
                "<button label=\"Downloading...\" supertip=\"Click on the Template Library button " +
                    "again in a few minutes. If the list does not load, please contact BelreVo " +
                    "Support (support@belrevo.com).\"/>\n                    " +
                    "<menuSeparator />\n                    " +
                    "<button label=\"Online Assistant\" tag=\"syvarel://oa?action=oa_page_open&amp;page_id=22423\">\n                        " +
                    "<Actions>\n                            <Action ActionID=\"TemplateLibrary.OpenUrl\" />\n                        </Actions>\n                    " +
                    "</button>\n                    ";
        }

        public TemplateList TemplateList { get; private set; } = new TemplateList(new Dictionary<string, TemplateMetadata>(), DateTime.MinValue);

        public int MaxCheckFrequencyInMinutes { get { return _maxCheckFrequencyInMinutes.Value; } }

        // If true, templates that specify RefreshOnOpen should be refreshed when opened.
        public bool RefreshOnOpenWorkbook(string key)
        {
            if (_disableRefreshOnOpenWb.Value) return false;
            return TemplateList.Templates.ContainsKey(key)
                ? TemplateList.Templates[key].RefreshOnOpen
                : false;
        }

        private readonly IInputOutput _ioImpl;
        private readonly ISettings _settings;
        private bool _hasChanged;
        private DateTime _nextServiceCall = DateTime.MinValue;
        private string _ribbonXml = "";
        private List<MenuElement> _menuElements;

        private readonly Lazy<int> _maxCheckFrequencyInMinutes;
        private readonly Lazy<bool> _disableRefreshOnOpenWb;
        private readonly Lazy<string> _cachePath;
        private readonly Lazy<TemplateHistory> _templateHistory;
        private readonly Lazy<RecentlyViewedTemplates> _rvTemplates;

        private const string RecentlyViewedCategory = "Recently Viewed/";
        private Task _recentlyViewedFetch;

        // Get the XML for the menu
        public string GetUpdatedRibbonXml()
        {
            if (!HasChanged && IsInitialized())
            {
                FetchRecentlyViewedInBackground();
                if (TemplateHistory.HasChanged || RecentlyViewedTemplates.HasChanged)
                {
                    TemplateHistory.HasChanged = false;
                    RecentlyViewedTemplates.HasChanged = false;
                    _ribbonXml = BuildRibbonXml();
                }
                return _ribbonXml;
            }
            // Must request every time until we have downloaded the list (don't change _nextServiceCall)
            HasChanged = false;
            UpdateTemplateList(Timeout.Offline);
            return _ribbonXml;
        }


        public string GetTemplateFile(string key)
        {
            // Ensure validality, the call does nothing if not required
            if (!IsInitialized())
            {
                UpdateTemplateList(Timeout.Short);
            }
            return File.NewFileForTemplate(key, this)?.Filename;
        }

        public TemplateHistory TemplateHistory { get { return _templateHistory.Value; } }

        public RecentlyViewedTemplates RecentlyViewedTemplates { get { return _rvTemplates.Value; } }

        private string CachePath { get { return _cachePath.Value; } }

        // Choose the next valid time to consider a network call
        private void SetNextServiceCall()
        {
            _nextServiceCall = DateTime.Now.AddSeconds(Math.Max(60 * MaxCheckFrequencyInMinutes, 1));
        }

        private bool HasChanged
        {
            get
            {
                if (_ioImpl.LastModification(File.NewFileForTemplateList(Timeout.Offline, this).Filename) > TemplateList.LastModification)
                {
                    _hasChanged = true;
                }
                if (DateTime.Now >= _nextServiceCall)
                {
                    SetNextServiceCall();
                    File repo = File.NewFileForTemplateList(Timeout.Short, this);
                    if (repo.DownloadFailed)
                    {
                        TLLog.TraceMsg("Template list download failed, triggering background update");
                        File.TemplateListInBackground(this);
                    }
                    _hasChanged = _hasChanged || repo.HasChanged;
                }
                return _hasChanged;
            }
            set { _hasChanged = value;  }
        }

        // We create our implementations here
        public TemplateListManager() : this(GetImplementation()) { }

        private static (IInputOutput, ISettings) GetImplementation()
        {
            IOImplementation impl = new IOImplementation();
            return (impl, impl);
        }

        // Storing file for testing
        internal TemplateListManager((IInputOutput ioImpl, ISettings settings) impl)
        {
            _ioImpl = impl.ioImpl;
            _settings = impl.settings;

            _disableRefreshOnOpenWb = new Lazy<bool>(() => _settings.DisableRefreshWorbook());
            _maxCheckFrequencyInMinutes = new Lazy<int>(() => _settings.MaxCheckFrequencyInMinutes());
            _cachePath = new Lazy<string>(() => _settings.CachePath());
            _templateHistory = new Lazy<TemplateHistory>(() => new TemplateHistory(_ioImpl, _settings));
            _rvTemplates = new Lazy<RecentlyViewedTemplates>(() => new RecentlyViewedTemplates(_ioImpl, _settings));
        }

        // Check if we have already loaded the Ribbon XML
        private bool IsInitialized()
        {
            return !string.IsNullOrWhiteSpace(_ribbonXml);
        }

        internal void DeleteOldTemplates()
        {
            var templates = TemplateList.Templates;
            var history = TemplateHistory.History;
            string cachePath = CachePath;
            // Remove in history but not present in server list
            foreach (var templateAndETag in history)
            {
                if (!templates.ContainsKey(templateAndETag.Key))
                {
                    // It's ok to access to the file system and delete it, we should be the only one using it. It stays small.
                    try
                    {
                        string localFile = File.ComputeLocalPath(cachePath, templateAndETag.Key);
                        if (_ioImpl.FileExists(localFile))
                        {
                            if (_ioImpl.DeleteFile(localFile))
                            {
                                TLLog.Info($"'{localFile}' deleted.");
                            }
                            else
                            {
                                TLLog.Info($"Could not delete path = '{localFile}'");
                            }
                        }
                        else
                        {
                            TLLog.Info($"'{localFile}' not found.");
                        }
                    }
                    catch (IOException e) {
                        TLLog.Error($"Error while deleting cached template due to : '{e}'");
                    }
                }
            }
        }

        // This will update the Template list, and update the XML
        private void UpdateTemplateList(Timeout timeout = Timeout.Short)
        {
            if( !OfficeApplication.IsThreadSta ) {
                TLLog.Error("Update of the template list should only happen on the main thread.");
            }

            try
            {
                File templateList = File.NewFileForTemplateList(timeout, this);
                string repoListFilename = templateList.Filename;
                TemplateListParser parser = string.IsNullOrWhiteSpace(repoListFilename)
                    ? null
                    : TemplateListParser.FromFile(repoListFilename, _ioImpl);
                if (parser == null)
                {
                    _ribbonXml = Constants.DefaultXmlMenu;
                }
                else {
                    _menuElements = parser.MenuElements;
                    TemplateList = parser.GetTemplateList();
                    FetchRecentlyViewedInBackground();
                    _ribbonXml = BuildRibbonXml();
                    DeleteOldTemplates();
                }

                if (templateList.DownloadFailed)
                {
                    TLLog.TraceMsg("Template list download failed, triggering background update");
                    File.TemplateListInBackground(this);
                }
            }
            catch (Exception e)
            {
                TLLog.Error("Reading the template list failed: ", e);
                if (string.IsNullOrWhiteSpace(_ribbonXml))
                {
                    _ribbonXml = Constants.DefaultXmlMenu;
                }
            }
        }

        private bool IsRecentlyViewedEnabled
        {
            get
            {
                if (_menuElements == null)
                    return false;

                return _menuElements.Exists(m => m.Category == RecentlyViewedCategory);
            }
        }

        private void FetchRecentlyViewedInBackground()
        {
            if (!IsRecentlyViewedEnabled)
                return;

            if (_recentlyViewedFetch != null && !_recentlyViewedFetch.IsCompleted)
                return;

            _recentlyViewedFetch = Task.Run(() =>
            {
                RecentlyViewedTemplates.UpdateFromServer(_ioImpl.GetRecentlyViewed());
            });
        }

        private string BuildRibbonXml()
        {
            if (_menuElements == null)
                return _ribbonXml;

            // Build menu list, injecting recently viewed items after the category placeholder
            var menuElements = _menuElements;
            int recentlyViewedIndex = _menuElements.FindIndex(m => m.Category == RecentlyViewedCategory);

            if (recentlyViewedIndex >= 0)
            {
                var recentlyViewedItems = BuildRecentlyViewedItems();
                menuElements = new List<MenuElement>(_menuElements);
                menuElements.RemoveAll(m => m.Category == RecentlyViewedCategory);
                if (recentlyViewedItems.Count > 0)
                {
                    int insertIndex = Math.Min(recentlyViewedIndex, menuElements.Count);
                    menuElements.InsertRange(insertIndex, recentlyViewedItems);
                }
            }

            return RibbonXmlBuilder.MenuToXml(TemplateList, TemplateHistory, menuElements);
        }

        private List<MenuElement> BuildRecentlyViewedItems()
        {
            var result = new List<MenuElement>();
            if (RecentlyViewedTemplates.Keys.Count == 0)
                return result;

            var entryByFileName = new Dictionary<string, MenuElement>();
            foreach (var element in _menuElements)
            {
                if (element.Type == MenuElement.ElementType.Template && element.TemplateKey != null)
                {
                    string key = Path.GetFileName(element.TemplateKey);
                    if (!entryByFileName.ContainsKey(key))
                        entryByFileName[key] = element;
                }
            }

            foreach (string key in RecentlyViewedTemplates.Keys)
            {
                if (entryByFileName.TryGetValue(key, out var original))
                {
                    var copy = original.Copy();
                    copy.Category = RecentlyViewedCategory;
                    result.Add(copy);
                }
            }
            return result;
        }

        internal void UpdateRecentlyViewed(string templateKey)
        {
            RecentlyViewedTemplates.UpdateRecentlyViewed(templateKey);
        }

        internal static void WaitForBackgroundDownloadToComplete(int timeoutInMilliSeconds)
        {
            File.WaitForBackgroundDownloadToComplete(timeoutInMilliSeconds);
        }

        private class File
        {
            private const string TemplateListFName = "repo.json";

            public string Filename { get; private set; }
            public bool HasChanged { get; private set; }
            public bool DownloadFailed { get; private set; }

            private static Task _downloadRepoInBackground;
            private readonly string _key;
            private readonly string _expectedEtag;
            private readonly IInputOutput _impl;
            private readonly string _cachePath;
            private readonly Timeout _timeout;
            private static bool IsBackgroundDownloadIsRunning() => _downloadRepoInBackground != null && !_downloadRepoInBackground.IsCompleted;

            public static File NewFileForTemplateList(Timeout timeout, TemplateListManager handler)
            {
                // We do not want to have long synchronous call, if a background job is running use the current file.
                return new File(TemplateListFName, null, handler.CachePath, handler._ioImpl,
                    IsBackgroundDownloadIsRunning()
                        ? Timeout.Offline
                        : timeout);
            }

            public static void TemplateListInBackground(TemplateListManager handler)
            {
                if (IsBackgroundDownloadIsRunning())
                {
                    return;
                }
                TLLog.TraceMsg("Starting background download");
                _downloadRepoInBackground = Task.Run(() =>
                {
                    new File(TemplateListFName, null, handler.CachePath, handler._ioImpl, Timeout.Infinite);
                    handler.SetNextServiceCall();
                });
            }

            public static File NewFileForTemplate(string key, TemplateListManager handler)
            {
                if (!handler.TemplateList.Templates.ContainsKey(key))
                {
                    TLLog.Error("Template List is inconsistent: '" + key + "' has no Etag");
                    return null;
                }
                return new File(key, handler.TemplateList.Templates[key].Etag, handler.CachePath, handler._ioImpl,
                    Timeout.Infinite);
            }

            internal static void WaitForBackgroundDownloadToComplete(int timeoutInMilliSeconds)
            {
                if (IsBackgroundDownloadIsRunning())
                {
                    _downloadRepoInBackground.Wait(timeoutInMilliSeconds);
                }
            }

            // Create a file if it does not exist
            internal File(string key, string expectedEtag, string cachePath, IInputOutput impl, Timeout timeout)
            {
                _key = key;
                _expectedEtag = expectedEtag;
                _impl = impl;
                _cachePath = cachePath;
                _timeout = timeout;

                bool hasChanged;
                string localFilename;
                bool failedToDownload;
                FetchIfNeeded(out hasChanged, out localFilename, out failedToDownload);
                HasChanged = hasChanged;
                Filename = localFilename;
                DownloadFailed = failedToDownload;
            }

            private void FetchIfNeeded(
                out bool localFileHasChanged, out string localFilename, out bool failedToDownload)
            {
                localFilename = Path.Combine(_cachePath, _key.Replace('/', '\\'));
                localFileHasChanged = false;
                failedToDownload = false;

                if (!IsWithinFolder(_cachePath, localFilename))
                {
                    TLLog.Error("Template key '" + _key + "' resolves outside the cache folder");
                    localFilename = "";
                    return;
                }

                try
                {
                    _impl.EnsurePathExists(localFilename);
                }
                catch (Exception e)
                {
                    TLLog.Error("Failed to create the directory for '" + localFilename + "'", e);
                    localFilename = "";
                    return;
                }

                string calculatedEtag = _impl.CalculateMD5FromFile(localFilename);
                if (_expectedEtag != null && _expectedEtag == calculatedEtag)
                {
                    // Check hashes
                    return;
                }

                if (_expectedEtag != null)
                {
                    TLLog.TraceMsg("Need to fetch " + _key + " from server because etag mismatch '" + _expectedEtag +
                        "'!='" + calculatedEtag + "'");
                }

                string eTag = null;
                if (_timeout != Timeout.Offline)
                {
                    DateTime beginDownloadTime = DateTime.UtcNow;

                    HttpStatusCode? result = _impl.Fetch(_key, _timeout, out var responseWrapper);
                    switch (result)
                    {
                        case HttpStatusCode.NoContent:
                            try
                            {
                                _impl.HandleCustomRedirection(responseWrapper.Location, localFilename, out eTag, out failedToDownload);
                            }
                            catch (Exception e)
                            {
                                TLLog.Error("Failed to handle 204 redirection to '" + localFilename + "'", e);
                            }
                            break;
                        case HttpStatusCode.NotModified:
                            eTag = responseWrapper.Etag;
                            break;
                        case HttpStatusCode.OK:
                            if (!_impl.SaveFileAs(responseWrapper, localFilename))
                                break;

                            eTag = responseWrapper.Etag;
                            break;
                        default:
                            failedToDownload = true;
                            string responseText = responseWrapper?.StatusText.Trim() ?? "";
                            if (String.IsNullOrEmpty(responseText))
                            {
                                var response = responseWrapper?.DataAsBinary as byte[];
                                if (response != null && response.Length > 0)
                                    responseText = System.Text.Encoding.UTF8.GetString(response, 0, response.Length).Trim();
                            }

                            TLLog.Error($"Failed to download '{_key}': {responseWrapper?.StatusCode ?? 0} {responseText}");
                            break;
                    }

                    TimeSpan downloadTimeSpan = DateTime.UtcNow - beginDownloadTime;
                    LogDownload(failedToDownload, downloadTimeSpan);
                }
                // This is for the template list, where we want to detect new version. However if there is a failure we want to stick with the current...
                TLLog.TraceMsg(
                    $"New etag: '{eTag}' Expected etag: '{_expectedEtag}' Locally calculated etag: '{calculatedEtag}'");
                localFileHasChanged = (eTag != null) && (eTag != calculatedEtag);

                if (string.IsNullOrEmpty(eTag) && string.IsNullOrEmpty(calculatedEtag))
                {
                    localFilename = "";
                }
            }

            private void LogDownload(bool failed, TimeSpan delta)
            {
                string result = failed ? "failed" : "succeeded";
                TLLog.TraceMsg($"Background download of '{_key}' to '{Filename}' in {delta.TotalSeconds} s {result}");

                if (failed || (_timeout == Timeout.Infinite && delta.TotalMilliseconds > Constants.ShortTimeoutInMs))
                {
                    TemplateKey templateKey = new TemplateKey(_key);
                    Dictionary<string, object> parameters = new Dictionary<string, object>
                    {
                        {"categoryFull", templateKey.Category},
                        {"templateFilename", templateKey.Filename},
                        {"elapsed", delta.TotalSeconds}
                    };
                    if (failed)
                    {
                        parameters.Add("failed", true);
                    }
                    var encodedMap = new Dictionary<string, string>
                        {
                            {"tl", "@JSON:" + JsonConvert.SerializeObject(parameters)}
                        };
                    BelreVo.Utilities.Atlas.Log.Usage("templateLibrary.Timing", encodedMap);
                }
            }

            // We need this before we initialize the Templates from repo
            public static string ComputeLocalPath(string cachePath, string key)
            {
                string localPath = Path.Combine(cachePath, key.Replace('/', '\\'));
                if (!IsWithinFolder(cachePath, localPath))
                {
                    throw new IOException("Template key '" + key + "' resolves outside the cache folder");
                }
                return localPath;
            }

            private static bool IsWithinFolder(string folder, string path)
            {
                string root = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
                if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    root += Path.DirectorySeparatorChar;
                }
                return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
