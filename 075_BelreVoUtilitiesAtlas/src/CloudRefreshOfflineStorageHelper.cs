/*
 * Reads three JSON lists of files, to download, downloaded and failed, from one offline storage
 * area, each as a dictionary of CloudRefreshFileInfo. All reads go through GetFileDictionary,
 * which tries up to three times and returns an empty dictionary rather than throwing. The storage
 * object and file names are protected so subclasses can use them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Atlas
{
    public class CloudRefreshOfflineStorageHelper : ICloudRefreshOfflineStorageReader
    {
        protected readonly OfflineAppStorage _offlineAppStorage;

        private const int MaxRetries = 3;
        protected const string OfflineStoragePath = "OFFICE_REFRESH_API";
        protected const string FilesToDownload = "FILES_TO_DOWNLOAD";
        protected const string DownloadedFiles = "DOWNLOADED_FILES";
        protected const string FailedFiles = "FAILED_FILES";

        public CloudRefreshOfflineStorageHelper()
        {
            _offlineAppStorage = new OfflineAppStorage(OfflineStoragePath);
        }

        public virtual Dictionary<string, CloudRefreshFileInfo> GetFilesToDownload()
        {
            return GetFileDictionary(FilesToDownload);
        }

        public virtual Dictionary<string, CloudRefreshFileInfo> GetDownloadedFiles()
        {
            return GetFileDictionary(DownloadedFiles);
        }

        public virtual Dictionary<string, CloudRefreshFileInfo> GetFailedFiles()
        {
            return GetFileDictionary(FailedFiles);
        }

        protected Dictionary<string, CloudRefreshFileInfo> GetFileDictionary(string fileName)
        {
            for (var i = 0; i < MaxRetries; i++)
            {
                try
                {
                    var fileContents = _offlineAppStorage.ReadFile(fileName);

                    // Empty or missing contents give an empty dictionary; JSON that is the literal
                    // null deserializes to null and is returned as is.
                    return string.IsNullOrEmpty(fileContents)
                        ? new Dictionary<string, CloudRefreshFileInfo>()
                        : JsonConvert.DeserializeObject<Dictionary<string, CloudRefreshFileInfo>>(fileContents);
                }
                catch (IOException e)
                {
                    Log.Error("Failed to get file dictionary from " + fileName, e);
                    try
                    {
                        // Only these two exact messages delete the stored file and return an empty
                        // dictionary at once; any other IOException, or a failed delete, is logged
                        // and the loop tries again.
                        if (string.Equals(e.Message, "Unsupported file format") ||
                            string.Equals(e.Message, "Unsupported Encryption Method"))
                        {
                            _offlineAppStorage.DeleteFile(fileName);
                            return new Dictionary<string, CloudRefreshFileInfo>();
                        }
                    }
                    catch (Exception e2)
                    {
                        Log.Error("Error deleting file " + fileName, e2);
                    }
                }
                catch (Exception e)
                {
                    Log.Error("Failed to get file dictionary from " + fileName, e);
                }
            }
            // Reached after three failed attempts.
            return new Dictionary<string, CloudRefreshFileInfo>();
        }
    }
}
