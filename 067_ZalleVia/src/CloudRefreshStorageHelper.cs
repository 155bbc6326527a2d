using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ZalleVia
{
    /// <summary>
    /// Helper methods that manage reading and writing to cloud refresh files
    /// </summary>
    internal class CloudRefreshStorageHelper : CloudRefreshOfflineStorageHelper, ICloudRefreshStorageHelper, ICloudRefreshOfflineStorageReader
    {
        /// <summary>
        /// Static, so every instance of this helper serialises its read-modify-write cycles on the
        /// same lock.
        /// </summary>
        private static object _fileWriteLock = new object();

        /// <inheritdoc/>
        public void ReplaceFilesToDownloadDictionary(Dictionary<string, CloudRefreshFileInfo> newFileDictionary)
        {
            try
            {
                lock(_fileWriteLock)
                {
                    // Replaces the whole stored list; entries not in the new dictionary are
                    // dropped.
                    string jsonString = JsonConvert.SerializeObject(newFileDictionary);
                    _offlineAppStorage.WriteFile("FILES_TO_DOWNLOAD", jsonString);
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so callers cannot tell whether the write
                // happened.
                Log.Error($"Failed To Update Dictionary: {ex}");
            }
        }

        /// <inheritdoc/>
        public void AddFileListToFilesToDownload(List<CloudRefreshFileInfo> fileList)
        {
            AddFileListToDictionary(fileList, "FILES_TO_DOWNLOAD");
        }

        /// <inheritdoc/>
        public void AddFileToDownloadedFiles(CloudRefreshFileInfo file)
        {
            AddFileToDictionary(file, "DOWNLOADED_FILES");
        }

        /// <inheritdoc/>
        public void AddFileToFailedFiles(CloudRefreshFileInfo file)
        {
            AddFileToDictionary(file, "FAILED_FILES");
        }

        private void AddFileToDictionary(CloudRefreshFileInfo file, string fileName)
        {
            try
            {
                lock (_fileWriteLock)
                {
                    // Reading inside the lock keeps two writers from each loading the same
                    // snapshot and losing one another's additions.
                    var fileDictionary = GetFileDictionary(fileName);

                    // Overwriting what's there with the new one seems counter-intuitive. The issue is that our CloudRefreshFileInfo classes don't
                    // always have the same attributes. If ALVATECExcel does a get on files to download, we create classes without IsRelevantToUser.
                    // The Excel Sync queue writes to the same list, adding files to download. When we know better, we can add this override.
                    fileDictionary.Remove(file.Id);
                    // Remove then Add replaces an existing entry with the same Id instead of
                    // throwing on a duplicate key; a null Id throws and is logged.
                    fileDictionary.Add(file.Id, file);
                    string jsonString = JsonConvert.SerializeObject(fileDictionary);
                    _offlineAppStorage.WriteFile(fileName, jsonString);
                    Log.Debug("Added file " + file.Id + " to " + fileName);
                }
            }
            catch (Exception ex)
            {
                Log.Error($"Error adding file to {fileName}: {ex}");
            }
        }

        /// <summary>
        /// Writes once for the whole list; a failure on any entry aborts the batch, so nothing from
        /// it is stored.
        /// </summary>
        private void AddFileListToDictionary(List<CloudRefreshFileInfo> fileList, string fileName)
        {
            try
            {
                lock (_fileWriteLock)
                {
                    var fileDictionary = GetFileDictionary(fileName);
                    foreach (var file in fileList)
                    {
                        // Later duplicates in the list win, since each replaces the one added
                        // before it.
                        fileDictionary.Remove(file.Id);
                        fileDictionary.Add(file.Id, file);
                        Log.Debug("Adding " + file.Id + " to file " + fileName);
                    }

                    string jsonString = JsonConvert.SerializeObject(fileDictionary);
                    _offlineAppStorage.WriteFile(fileName, jsonString);
                    // The count is of entries passed in, not of new keys, because replaced Ids are
                    // counted too.
                    Log.Debug($"Wrote {fileList.Count} new files to {fileName}");
                }
            }
            catch (Exception ex)
            {
                Log.Error($"Error adding file to {fileName}: {ex}");
            }
        }
    }
}
