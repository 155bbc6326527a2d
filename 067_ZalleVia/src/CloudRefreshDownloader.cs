/*
 * Downloads files that a remote refresh service has processed into local folders, driven by three
 * loops that Start launches together. A check loop waits until selected jobs leave the queue, then
 * polls each job's status and downloads or fails it. A named-pipe listener receives file infos
 * from a client and adds them to the storage helper's FILES_TO_DOWNLOAD list. A scheduled-job
 * poller adds new scheduled jobs to that list. Both the listener and the poller restart the check
 * loop through the shared static polling task. Two static locks guard moves between the
 * to-download, downloaded and failed dictionaries.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Mime;
using System.Threading.Tasks;
using System.IO.Abstractions;
using System.IO.Pipes;
using System.Windows.Threading;
using System.IO;
using Newtonsoft.Json.Linq;

namespace ZalleVia
{
    /// <summary>
    /// The pipe, its reader, the polling task, the polling intervals and both locks are static, so
    /// every instance in the process shares them.
    /// </summary>
    public class CloudRefreshDownloader
    {
        #region Constructors

        /// <summary>
        /// Takes every dependency from the caller. Because _isOnlinePollingInterval is static,
        /// setting it to 0 here also affects any other instance in the process: the feature-check
        /// retry in PollForScheduledJobs then retries without any delay.
        /// </summary>
        internal CloudRefreshDownloader(IFileSystem fileSystem, IExecutor executor, ICloudRefreshStorageHelper storageHelper, IAlvatecApiWrapper fdsApiWrapper, IAtlasProductValidityWrapper apvWrapper)
        {
            _executor = executor;
            _fileSystem = fileSystem;
            _offlineStorageHelper = storageHelper;
            _fdsApi = fdsApiWrapper;
            _AtlasProductValidity = apvWrapper;
            _isOnlinePollingInterval = 0; // set to 0 for unit tests
        }

        /// <summary>
        /// Builds the concrete implementations. It keeps the intervals that the static initializers
        /// read from the registry.
        /// </summary>
        public CloudRefreshDownloader()
        {
            _executor = new Executor();
            _fileSystem = new FileSystem();
            _offlineStorageHelper = new CloudRefreshStorageHelper();
            _fdsApi = new AlvatecApiWrapper();
            _AtlasProductValidity = new ApvWrapper();
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Starts all three loops without awaiting them and returns once each reaches its first
        /// await. Only the check loop is stored, so StartPollingAndDownloadingFiles can tell
        /// whether a check is still running. The other two loops catch their own exceptions, and
        /// PollForScheduledJobs can end early if the feature is inactive.
        /// </summary>
        public void Start()
        {
            _pollingTask = CheckForFilesAsync();
            WaitForRefreshEventsAsync();
            PollForScheduledJobs();
        }

        #endregion

        #region Private methods

        // For when user clicks a refresh button
        private async Task CheckForFilesAsync()
        {
            // Repeats rounds of download while GetPollableFiles finds anything. Completed is set
            // only when a recheck after a round comes back empty. If the first check finds
            // nothing, the button state is not touched at all. Any exception is logged and ends
            // the task, so a later StartPollingAndDownloadingFiles can start a new one.
            try
            {
                Log.Debug("Checking for pollable files.");
                var pollableFiles = await GetPollableFiles();
                while (pollableFiles.Count > 0)
                {
                    SetButtonStateEnum(CloudRefreshNotificationEvent.CloudRefreshButtonState.Refreshing);
                    
                    await PollAndDownloadFiles();
                    
                    // Check for new files that were selected during PollAndDownload
                    pollableFiles = await GetPollableFiles();
                    if(pollableFiles.Count == 0)
                    {
                        SetButtonStateEnum(CloudRefreshNotificationEvent.CloudRefreshButtonState.Completed);
                    }
                }

                Log.Debug("Finished checking for pollable files.");
            }
            catch (Exception e)
            {
                Log.Error("Error checking for files", e);
            }

        }

        /// <summary>
        /// Return all files in FILES_TO_DOWNLOAD that are found as jobs in the API and are no longer queued or on hold.
        /// Doubles the wait time after each check, up to the maximum timeout.
        /// </summary>
        internal async Task<HashSet<CloudRefreshFileInfo>> GetPollableFiles()
        {
            // Holds files whose jobs have left the queue. It is a set, so a job listed twice adds
            // its file once.
            var pollableFiles = new HashSet<CloudRefreshFileInfo>();

            var fileInfoDictionary = _offlineStorageHelper.GetFilesToDownload();

            if (fileInfoDictionary.Count == 0) // no selected files
            {
                return pollableFiles;
            }

            // The wait comes before every API check, so every call waits at least one second. With
            // the default _maxTimeout of 20000 the waits are 1000, 2000, 4000, 8000, 16000, then
            // 20000 from then on. The switch happens because 16000 is at least half of 20000, so
            // the cap replaces any further doubling.
            int timeout = 1000;
            bool pollableFilesInQueue;
            do
            {
                pollableFilesInQueue = false;

                await Task.Delay(timeout);

                timeout = timeout >= _maxTimeout / 2 ? _maxTimeout : timeout * 2;
                
                // GetJobs returns an empty list on any error, which leaves pollableFilesInQueue
                // false and ends the loop with an empty set. Jobs whose ids are not selected are
                // ignored. Selected files with no matching job are never returned. Every status
                // other than queued or on_hold counts as pollable, and the status endpoint then
                // decides the outcome.
                foreach (JobStatus job in await GetJobs())
                {
                    if (fileInfoDictionary.ContainsKey(job.Id))
                    {
                        // If they're in the queue, we need to wait until they're processing
                        if (job.Status.Equals("queued", StringComparison.OrdinalIgnoreCase) || job.Status.Equals("on_hold", StringComparison.OrdinalIgnoreCase))
                        {
                            pollableFilesInQueue = true;
                        }
                        else
                        {
                            pollableFiles.Add(fileInfoDictionary[job.Id]);
                        }
                    }
                }

                // Keep waiting while nothing is pollable yet and some files are still queued or on hold
            } while (pollableFiles.Count == 0 && pollableFilesInQueue);

            return pollableFiles;
        }

        /// <summary>
        /// Call /v1/jobs to get jobs with their statuses
        /// </summary>
        /// <returns>List of JobStatus object or empty if error with request</returns>
        private async Task<List<JobStatus>> GetJobs()
        {
            try
            {
                IRequest request = _executor.CreateRequest(RefreshServiceName, $"{JobsEndpoint}/atlas");
                request.HttpMethod = HttpMethod_t.HTTP_GET;

                IResponse response = await ExecuteAsyncRequest(request);

                // Only a 200 status level with a non-empty body is deserialized. A null response
                // when offline, or any other status, falls through to the empty list.
                if (response != null && (int)response.StatusLevel == 200 && !string.IsNullOrEmpty(response.DataAsString))
                {
                    return JsonConvert.DeserializeObject<List<JobStatus>>(response.DataAsString);
                }
            }
            catch (Exception e)
            {
                Log.Error("Error getting job information from API", e);
            }

            return new List<JobStatus>();
        }

        /// <summary>
        /// Check to see if any files in FILES_TO_DOWNLOAD are complete.
        /// Send status requests until the files are ready or failed
        /// </summary>
        private async Task PollAndDownloadFiles()
        {
            // Maps each file id to its running download task, so a file gets at most one task per
            // call even if it shows up again. Every 10 seconds it fetches pollable files again,
            // adds tasks for new ids and rebuilds the WhenAll. The loop ends only when the latest
            // snapshot has completed at the moment of the check. WhenAll over no tasks is already
            // complete, so an empty first result returns at once.
            Dictionary<string, Task<bool>> FileDownloadTaskDictionary = new Dictionary<string, Task<bool>>();

            FileDownloadTaskDictionary = await AddFilesToDownloadTasks(FileDownloadTaskDictionary);
            Task<bool[]> listOfTasks = Task.WhenAll(FileDownloadTaskDictionary.Values);

            // wait until all files in queue are downloaded or failed
            while (!listOfTasks.IsCompleted)
            {
                await Task.Delay(10000);
                FileDownloadTaskDictionary = await AddFilesToDownloadTasks(FileDownloadTaskDictionary);
                listOfTasks = Task.WhenAll(FileDownloadTaskDictionary.Values);
            }
            return;
        }

        /// <summary>
        /// Changes the dictionary passed in and returns that same dictionary. Each call also waits
        /// inside GetPollableFiles, so each 10-second tick in PollAndDownloadFiles takes at least
        /// one second longer.
        /// </summary>
        private async Task<Dictionary<string, Task<bool>>> AddFilesToDownloadTasks(Dictionary<string, Task<bool>> fileDownloadTaskDictionary)
        {
            HashSet<CloudRefreshFileInfo> files = await GetPollableFiles();
            foreach (CloudRefreshFileInfo file in files)
            {
                if (!fileDownloadTaskDictionary.ContainsKey(file.Id))
                {
                    // The task starts running as soon as PollAndDownload is called; it is only
                    // collected here.
                    Task<bool> task = PollAndDownload(file);
                    fileDownloadTaskDictionary.Add(file.Id, task);
                }
            }
            return fileDownloadTaskDictionary;
        }

        /// <summary>
        /// Check status of a file. If ready, download it. Otherwise, mark it as failed
        /// </summary>
        private async Task<bool> PollAndDownload(CloudRefreshFileInfo file)
        {
            bool isFileDownloaded = false;
            try
            {
                // Each outcome below decides whether the file leaves FILES_TO_DOWNLOAD. If
                // DownloadFile returns false, it has already moved the file to failed, except when
                // the user was offline.
                var statusCode = await CheckStatusUntilReadyOrFailedAsync(file);
                switch (statusCode)
                {
                    case 201: // Started Job successfully - Job is finished and ready for download
                        isFileDownloaded = await DownloadFile(file);
                        break;

                    // A 503 comes either from the server or from
                    // CheckStatusUntilReadyOrFailedAsync when the user is offline. The file stays
                    // in FILES_TO_DOWNLOAD, so a later check can pick it up again.
                    case 503:
                        Log.Error($"Failed to get status of file {file.Id} status code {statusCode}");
                        break;

                    // Failure: The call to the API was not completed successfully and the file cannot be downloaded.
                    case 400: // Bad request
                    case 404: // Job not found
                    case 410: // Job was deleted
                    case 422: // File processed but returned an error.
                        MoveFileToFailedFiles(file);
                        Log.Debug($"Unable to download file {file.Id} status code {statusCode}");
                        break;

                    // This also covers a server 500 that ExecuteAsyncRequest returned after
                    // running out of retries.
                    default:
                        Log.Error($"Unexpected status code {statusCode}, marking file {file.Id} as failed");
                        MoveFileToFailedFiles(file);
                        break;
                }
            }
            catch (Exception e)
            {
                Log.Error("Exception while Polling/Downloading for fileid: " + file.Id, e);
                // Any exception also moves the file to failed, so it is not picked up again.
                MoveFileToFailedFiles(file);
            }

            // Any file that was not downloaded sets the button to Failed, including one
            // left in place by a 503.
            if(!isFileDownloaded)
            {
                SetButtonStateEnum(CloudRefreshNotificationEvent.CloudRefreshButtonState.Failed);
            }
            
            return isFileDownloaded;
        }

        /// <summary>
        /// Logs and swallows any exception from the notification call, so a button update can never
        /// stop a download or a polling round.
        /// </summary>
        private void SetButtonStateEnum(CloudRefreshNotificationEvent.CloudRefreshButtonState state)
        {
            try
            {
                CloudRefreshNotificationEvent.SetCloudRefreshButtonState(state, false);
            }
            catch (Exception e)
            {
                Log.Error("Exception when calling 'SetCloudRefreshButtonState'", e);
            }

        }

        /// <summary>
        /// Call the API at /v1/refresh/{fileId}/status as a long running request
        /// </summary>
        /// <returns>The status code of the response, 503 if not online, 400 on error</returns>
        private async Task<uint> CheckStatusUntilReadyOrFailedAsync(CloudRefreshFileInfo file)
        {
            try
            {
                IRequest request = _executor.CreateRequest(RefreshServiceName, $"{RefreshEndpoint}/{file.Id}/status");
                // The request is marked as long-running and uses _maxTimeout as its send and
                // receive timeout, so the service can hold the status call open while the job
                // finishes.
                request.EnableLongRunningRequest(waitForFirstResponseChunkSec: 5 * 1000, connectTimeoutSec: 1000, sendReceiveTimeoutSec: (uint)_maxTimeout);
                request.SetAllowResync(false);
                request.HttpMethod = HttpMethod_t.HTTP_GET;

                IResponse response = await ExecuteAsyncRequest(request);

                // A null response only happens when ExecuteAsyncRequest found the user offline.
                // Mapping it to 503 makes PollAndDownload leave the file queued instead of failing
                // it.
                if (response == null) // not online
                {
                    return 503;
                }

                return response.StatusCode;
            }
            catch (Exception e)
            {
                Log.Error("Error Checking status for fileid:" + file.Id, e);
                // Returning 400 sends the file to failed files in PollAndDownload.
                return 400;
            }
        }

        /// <summary>
        /// call the API at /v1/refresh/{fileId}/?deleteFile=false
        ///    Parse file name and content 
        ///    Save the file to its directory.
        /// </summary>
        /// <returns>True if the file is downloaded, false if failed</returns>
        internal async Task<bool> DownloadFile(CloudRefreshFileInfo file)
        {
            IRequest request = _executor.CreateRequest(RefreshServiceName, $"{RefreshEndpoint}/{file.Id}/?deleteFile=false");
            request.HttpMethod = HttpMethod_t.HTTP_GET;
            // Asks for the xlsx spreadsheet MIME type.
            request.SetHeader("Accept", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet");

            try
            {
                // The folder is checked before the request, so nothing is fetched for a missing
                // folder. The throw is caught below, and the file is marked as failed.
                if (!_fileSystem.Directory.Exists(file.Path))
                {
                    throw new DirectoryNotFoundException("The specified directory does not exist.");
                }

                IResponse response = await ExecuteAsyncRequest(request);
                // Offline returns false without moving the file, so it stays in FILES_TO_DOWNLOAD.
                if (response == null) // not online
                {
                    return false;
                }

                // Only a 200 writes the file. Any other code drops through to failed files.
                if (response.StatusCode == 200)
                {
                    // The name is updated on the object before it is moved, so the
                    // downloaded-files record keeps the name from the server.
                    file.Name = GetFileNameFromResponse(response, file.Name);

                    string filePath = _fileSystem.Path.Combine(file.Path, file.Name);
                    // WriteAllBytes replaces any existing file with the same name in that folder.
                    _fileSystem.File.WriteAllBytes(filePath, (byte[])response.DataAsBinary);
                    MoveFileToDownloadedFiles(file);
                    Log.Debug("Downloaded file " + file.Id);

                    //Deleting will decrement the job counter
                    bool deleted = await DeleteFile(file, true);
                    if(!deleted)
                    {
                        Log.Warn($"Failed to delete file {file.Id} from the API after download.");
                    }
                    return true;
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to download fileid: " + file.Id, e);
            }
            
            MoveFileToFailedFiles(file);
            return false;
        }

        /// <summary>
        /// Call the API at /v1/jobs/atlas/{atlasId}/deleteFile?expireOnly=false/true
        /// </summary>
        /// <returns>True if file was deleted</returns>
        internal async Task<bool> DeleteFile(CloudRefreshFileInfo file, bool expireOnly = false)
        {
            try 
            {
                // C# formats a bool as "True" or "False", so the query string carries those exact
                // words.
                IRequest request = _executor.CreateRequest(RefreshServiceName, $"{JobsEndpoint}/atlas/{file.Id}/deleteFile?expireOnly={expireOnly}");
                request.HttpMethod = HttpMethod_t.HTTP_DELETE;

                IResponse response = await ExecuteAsyncRequest(request);

                // Only a 200 status level counts as deleted. A null response when offline is
                // logged with an empty status code.
                if (response != null && (int)response.StatusLevel == 200)
                {
                    Log.Debug($"Successfully deleted file {file.Id} with expireOnly={expireOnly}.");
                    return true;
                }
                Log.Error($"Failed to delete file {file.Id}. Status code: {response?.StatusCode}");
            }
            catch (Exception e) 
            {
                Log.Error($"Exception while deleting file {file.Id}: {e}");
            }
            
            return false;
        }

        #region Polling for scheduled jobs

        // Checks if any new scheduled jobs are specified to go offline and adds the files to FILES_TO_DOWNLOAD
        internal async Task PollForScheduledJobs()
        {
            // Checks the feature first. If the feature is inactive, the method returns and
            // scheduled polling stops for the rest of the process. If the check throws, it waits
            // _isOnlinePollingInterval (five minutes by default) and tries again.
            bool checkingAPVKey = true;

            while (checkingAPVKey)
            {
                try
                {
                    if (!_AtlasProductValidity.IsAtlasFeatureActive("CloudRefresh"))
                    {
                        return;
                    }
                    checkingAPVKey = false;
                }
                catch (Exception e)
                {
                    Log.Warn("Failed to fetch CloudRefresh APV Key", e);
                    await Task.Delay(_isOnlinePollingInterval);
                }
            }

            // Polls forever. Each pass reads schedules, which may also change _pollingInterval,
            // then queues any new jobs and starts the check loop if something was added.
            while (true)
            {
                try
                {
                    List<ScheduledJob> scheduledJobsList = await CheckForScheduledJobsAsync();
                    if (AddNewJobsToFilesToDownload(scheduledJobsList))
                    {
                        StartPollingAndDownloadingFiles();
                    }

                    // The delay is inside the try, so an exception thrown before it starts the
                    // next pass without waiting.
                    await Task.Delay(_pollingInterval);
                }
                catch (Exception e)
                {
                    Log.Error(e);
                }
            }
        }

        /// <summary>
        /// Returns an empty list on any error or a non-200 response, so AddNewJobsToFilesToDownload
        /// then adds nothing.
        /// </summary>
        internal async Task<List<ScheduledJob>> CheckForScheduledJobsAsync()
        {
            try
            {
                Log.Debug("Checking for Scheduled Office Refresh Jobs");
                IRequest request = _executor.CreateRequest(RefreshServiceName, JobsEndpoint + "/atlas/schedules");
                request.HttpMethod = HttpMethod_t.HTTP_GET;

                IResponse response = await ExecuteAsyncRequest(request);

                if (response != null)
                {
                    // The interval is taken from any non-null response, even one whose status is
                    // not 200.
                    SetPollingIntervalFromResponse(response);
                    
                    if ((int)response.StatusLevel == 200 && !string.IsNullOrEmpty(response.DataAsString))
                    {
                        var jsonString = response.DataAsString;
                        return JsonConvert.DeserializeObject<List<ScheduledJob>>(jsonString);
                    }
                }
            }
            catch (Exception e)
            {
                Log.Error("Error getting scheduled job information from API", e);
            }
            return new List<ScheduledJob>();
        }

        /// <summary>
        /// Reads the X-Polling-Interval header in milliseconds. For example, "60000" sets 60000 and
        /// logs 60 seconds. A missing, empty or non-numeric value, or one equal to the current
        /// interval, changes nothing. Because the field is static, the new value applies to every
        /// instance.
        /// </summary>
        internal void SetPollingIntervalFromResponse(IResponse response)
        {
            // In milliseconds. To convert to seconds divide by 1000
            string pollingIntervalInMilliseconds = response.GetHeaderValue("X-Polling-Interval");

            if (!string.IsNullOrEmpty(pollingIntervalInMilliseconds) && int.TryParse(pollingIntervalInMilliseconds, out int parsedPollingInterval) && parsedPollingInterval != _pollingInterval)
            {
                _pollingInterval = parsedPollingInterval;
                Log.Debug($"Set new polling interval to {_pollingInterval/1000.0} seconds");
            }
        }

        /// <summary>
        /// Returns the shared interval, as read from the registry or last set from a response
        /// header.
        /// </summary>
        internal int GetPollingInterval()
        {

            return _pollingInterval;
         

        }

        #endregion

        #region File move methods

        /// <summary>
        /// Takes _fileMoveLock and then, inside RemoveFileFromFilesToDownload, _fileWriteLock. This
        /// is the same order as in MoveFileToFailedFiles, and GetJobsNotInOfflineAppStorage reads
        /// the three dictionaries under the same outer lock, so it never sees a half-moved file.
        /// RemoveFileFromFilesToDownload catches its own errors, so the file is still added to
        /// downloaded files even if the removal failed.
        /// </summary>
        private void MoveFileToDownloadedFiles(CloudRefreshFileInfo file)
        {
            try
            {
                lock (_fileMoveLock)
                {
                    RemoveFileFromFilesToDownload(file);
                    _offlineStorageHelper.AddFileToDownloadedFiles(file);
                }
            }
            catch (Exception e)
            {
                Log.Error($"Failed to move file {file.Id} to downloaded files: {e}");
            }
        }

        /// <summary>
        /// Same lock order and behavior as MoveFileToDownloadedFiles, but the file goes to failed
        /// files.
        /// </summary>
        private void MoveFileToFailedFiles(CloudRefreshFileInfo file)
        {
            try
            {
                lock (_fileMoveLock)
                {
                    RemoveFileFromFilesToDownload(file);
                    _offlineStorageHelper.AddFileToFailedFiles(file);
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to move file " + file.Id + " to failed files", e);
            }
        }

        /// <summary>
        /// Reads, changes and replaces the whole dictionary under _fileWriteLock, so an
        /// AddToFilesToDownload running at the same time cannot be lost between the get and the
        /// replace. Removing an id that is not there leaves the dictionary unchanged.
        /// </summary>
        private void RemoveFileFromFilesToDownload(CloudRefreshFileInfo file)
        {
            try
            {
                lock (_fileWriteLock)
                {
                    var filesToDownload = _offlineStorageHelper.GetFilesToDownload();
                    filesToDownload.Remove(file.Id);
                    _offlineStorageHelper.ReplaceFilesToDownloadDictionary(filesToDownload);
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to remove file " + file.Id + " from the files_to_download dictionary", e);
            }

        }

        #endregion
        #region File list methods

        /// <summary>
        /// An empty list returns without taking the lock or writing. A null list throws inside the
        /// try and is only logged.
        /// </summary>
        private void AddToFilesToDownload(List<CloudRefreshFileInfo> files)
        {
            try
            {
                if (files.Count == 0)
                {
                    return;
                }
                lock (_fileWriteLock)
                {
                    _offlineStorageHelper.AddFileListToFilesToDownload(files);
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        #endregion

        #region Scheduled Jobs Helper Methods

        /// <summary>
        /// Casts each scheduled job to a CloudRefreshFileInfo and keeps only ids not already
        /// stored. It returns true only when something was added, and that is what makes
        /// PollForScheduledJobs start the check loop. If the deserialized list is null, the
        /// exception is caught and the method returns false.
        /// </summary>
        private bool AddNewJobsToFilesToDownload(List<ScheduledJob> scheduledJobsList)
        {
            try
            {
                List<CloudRefreshFileInfo> fileInfosNotInAppStorage = GetJobsNotInOfflineAppStorage(scheduledJobsList.ConvertAll(job => (CloudRefreshFileInfo)job));

                if (fileInfosNotInAppStorage.Count > 0)
                {
                    Log.Debug($"Adding {fileInfosNotInAppStorage.Count} scheduled jobs to FILES_TO_DOWNLOAD");
                    AddToFilesToDownload(fileInfosNotInAppStorage);
                    return true;
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
            return false;
        }

        /// <summary>
        /// Filters a list of job statuses to find the ids not present in the FILES_TO_DOWNLOAD, DOWNLOADED_FILES, or FAILED_FILES dictionaries.
        /// </summary>
        /// <param name="jobList"> The list of jobstatuses(atlasids) from the refresh service</param>
        /// <returns>A list of Ids that are not present in the offline app storage dictionaries </returns>
        internal List<CloudRefreshFileInfo> GetJobsNotInOfflineAppStorage(List<CloudRefreshFileInfo> jobList)
        {
            // Takes a snapshot of all three dictionaries under _fileMoveLock, then filters outside
            // the lock. For example, jobs A, B and C, with A downloaded and B failed, return only
            // C. Failed ids are excluded, so this path never re-adds a failed scheduled job.
            List<CloudRefreshFileInfo> filteredList = new List<CloudRefreshFileInfo>();
            Dictionary<string, CloudRefreshFileInfo> filesToDdownload, failedFiles, downloadedFiles;

            lock (_fileMoveLock)
            {
                filesToDdownload = _offlineStorageHelper.GetFilesToDownload();
                failedFiles = _offlineStorageHelper.GetFailedFiles();
                downloadedFiles = _offlineStorageHelper.GetDownloadedFiles();
            }

            foreach (var job in jobList)
            {
                if (!filesToDdownload.ContainsKey(job.Id) && !failedFiles.ContainsKey(job.Id) && !downloadedFiles.ContainsKey(job.Id))
                {
                    filteredList.Add(job);
                }
            }
            return filteredList;
        }
        #endregion


        /// <summary>
        /// Sends a request and awaits its response if online, then retries a retryable status code up to a certain number of times.
        /// </summary>
        private async Task<IResponse> ExecuteAsyncRequest(IRequest request)
        {
            const int MaxRetries = 5;
            int iteration = 1;

            // This wait is not reset between retries, so a retry keeps growing from where the last
            // one stopped.
            int recieverTimeout = 1000;

            // The online check runs once, before any attempt.
            if (!_fdsApi.IsOnline())
            {
                Log.Debug("User is not online, returning null");
                return null;
            }

            IResponse response;
            do
            {
                IReceiver receiver = _executor.AsyncExecute(request, null);
                // Polls for readiness with the same doubling and cap as GetPollableFiles. With a
                // 20000 cap the waits are 1000, 2000, 4000, 8000, 16000, then 20000.
                while (!receiver.IsResponseReady())
                {
                    await Task.Delay(recieverTimeout);

                    recieverTimeout = recieverTimeout >= _maxTimeout / 2 ? _maxTimeout : recieverTimeout * 2;
                }

                response = receiver.ReceiveResponse(1000);

                // Request encountered a retryable error, will wait then retry
                if((int)response.StatusLevel == 500)
                {
                    Log.Error("Request encountered a retryable error: " + response.StatusCode + " -- Request Iteration: " + iteration);
                    await Task.Delay(iteration * 1000);
                }
                else
                {
                    return response;
                }
                iteration += 1;
            } while (iteration < MaxRetries);

            return response;
        }

        // Pipe server will wait for a client
        private async Task WaitForRefreshEventsAsync()
        {
            // Serves one client at a time on the single static pipe. After each connection it
            // reads every line, queues the files, starts the check loop if none is running, then
            // disconnects so the next client can connect. An IOException while waiting resets the
            // pipe before it waits again. Any other error is logged, and the loop goes on.
            while (true)
            {
                try
                {
                    try
                    {
                        await _cloudRefreshServerPipe.WaitForConnectionAsync();
                    }
                    catch (IOException)
                    {
                        _cloudRefreshServerPipe.Disconnect();
                        continue;
                    }
                    
                    if (_cloudRefreshServerPipe.IsConnected && _cloudRefreshServerPipe.CanRead)
                    {
                        // Client performed a refresh. Adds the files it sent to FILES_TO_DOWNLOAD
                        List<CloudRefreshFileInfo> files = await GetFileListFromStream();
                        AddToFilesToDownload(files);
                        Log.Debug("Request to poll received");
                        StartPollingAndDownloadingFiles();
                    }
                    _cloudRefreshServerPipe.Disconnect();
                }
                catch (Exception e)
                {
                    Log.Error(e);
                }
            }
        }

        // Read file contents from client. Each read-line corresponds to one file info. Adds each one to the list
        private async Task<List<CloudRefreshFileInfo>> GetFileListFromStream()
        {
            // Reads at least one line, and each line must hold one JSON file info. A line that
            // fails to parse is logged and skipped. StreamReader.EndOfStream may block the thread
            // until the client sends more data or closes its end.
            var fileInfoList = new List<CloudRefreshFileInfo>();
            do
            {
                try
                {
                    string readerData = await _reader.ReadLineAsync();
                    CloudRefreshFileInfo fileInfo = JsonConvert.DeserializeObject<CloudRefreshFileInfo>(readerData);
                    fileInfoList.Add(fileInfo);
                }
                catch (Exception e)
                {
                    Log.Error("Error getting list of files from stream.", e);
                }
            } while (!_reader.EndOfStream);
            return fileInfoList;
        }

        private void StartPollingAndDownloadingFiles()
        {
            // Starts a new check loop only when none is running. Task.Run with an async lambda
            // returns a task that finishes when the whole loop finishes. Files queued while a loop
            // is running are picked up by that loop's recheck after its current round.
            if (_pollingTask == null || _pollingTask.IsCompleted)
            {
                _pollingTask = Task.Run(() => { return CheckForFilesAsync(); });
            }
        }

        /// <summary>
        /// Reads the Content Disposition header's filename property to get the file name. If unsuccesful, the file keeps its current name
        /// </summary>
        private string GetFileNameFromResponse(IResponse response, string currentName)
        {
            try
            {
                // A missing or malformed header throws here and is caught, so the current name is
                // kept. For example, 'attachment; filename="Budget.xlsx"' gives "Budget.xlsx".
                ContentDisposition contentDisposition = new ContentDisposition(response.GetHeaderValue("content-disposition"));
                string fileName = contentDisposition.FileName;

                // This rejects names such as "..\x.xlsx", so the write in DownloadFile cannot
                // leave file.Path.
                if (!IsPlainFileName(fileName))
                {
                    Log.Warn("Ignoring file name from Content-Disposition header that is not a plain file name");
                    return currentName;
                }

                // The generic name OUT_calculated.xlsx is not used, so the file keeps the name it
                // already had.
                if (!fileName.Equals("OUT_calculated.xlsx"))
                {
                    return fileName;
                }
            }
            catch (Exception e)
            {
                Log.Error("Error creating ContentDisposition object", e);
            }
            return currentName;
        }

        /// <summary>
        /// True if the name has no directory or volume part and is a valid file name
        /// </summary>
        private bool IsPlainFileName(string name)
        {
            // Rejects blank names, "." and "..". Then it rejects any invalid file-name character,
            // and any name for which GetFileName returns something else. For example, "sub/a.xlsx"
            // gives "a.xlsx", so it is rejected.
            if (string.IsNullOrWhiteSpace(name) || name == "." || name == "..")
            {
                return false;
            }
            return name.IndexOfAny(_fileSystem.Path.GetInvalidFileNameChars()) < 0
                && string.Equals(_fileSystem.Path.GetFileName(name), name, StringComparison.Ordinal);
        }

        #endregion
        #region Private attributes
        /// <summary>
        /// Created when the type is first used, as a read-only (In) server, and never recreated.
        /// Each client connects to it, then WaitForRefreshEventsAsync disconnects it again.
        /// </summary>
        private static readonly NamedPipeServerStream _cloudRefreshServerPipe = new NamedPipeServerStream(CloudRefreshDownloaderConstants.PipeName, PipeDirection.In);
        /// <summary>
        /// Wraps the pipe for line reads and is kept across client connections.
        /// </summary>
        private static readonly StreamReader _reader = new StreamReader(_cloudRefreshServerPipe);
        private readonly IExecutor _executor;

        private const string RefreshEndpoint = "/v1/refresh";        // List of files to poll (open files)
        private const string JobsEndpoint = "/v1/jobs"; // List of files to poll (by job)

        /// <summary>
        /// Every request is created against this service name.
        /// </summary>
        private const string RefreshServiceName = "office-refresh";
        private const string RegistryPath = "OfficeIntegration";
        private const string MaxTimeoutSettingName = "CloudRefreshMaxTimeout";
        private const string JobPollingSettingName = "CloudRefreshPollingInterval";
        private const string CloudRefreshStateSettingName = "CloudRefreshButtonState";
        private const string IsOnlinePollingSetting = "CloudRefreshIsOnlinePollingInterval";
        /// <summary>
        /// Default used for both the job-polling interval and the wait between feature-check
        /// retries.
        /// </summary>
        private const int FiveMinutesInMs = 300 * 1000;      // Default to five minutes
        /// <summary>
        /// Default cap on the doubling waits in GetPollableFiles and ExecuteAsyncRequest.
        /// </summary>
        private const int TwentySecondsInMs = 20 * 1000;     // Default to twenty seconds
        /// <summary>
        /// Read once, when the type is first used.
        /// </summary>
        private static readonly int _maxTimeout = RegistryHelper.GetRegistryIntSetting(RegistryPath, MaxTimeoutSettingName, TwentySecondsInMs);
        /// <summary>
        /// Not readonly, because SetPollingIntervalFromResponse replaces it with the header value.
        /// </summary>
        private static int _pollingInterval = RegistryHelper.GetRegistryIntSetting(RegistryPath, JobPollingSettingName, FiveMinutesInMs);
        /// <summary>
        /// Wait between feature-check retries in PollForScheduledJobs. The internal constructor
        /// sets it to 0.
        /// </summary>
        private static int _isOnlinePollingInterval = RegistryHelper.GetRegistryIntSetting(RegistryPath, IsOnlinePollingSetting, FiveMinutesInMs);

        private readonly IAlvatecApiWrapper _fdsApi;
        private readonly IFileSystem _fileSystem;
        private readonly IAtlasProductValidityWrapper _AtlasProductValidity;
        private readonly ICloudRefreshStorageHelper _offlineStorageHelper;


        /// <summary>
        /// The current check loop, shared by all instances. A null or completed task means none is
        /// running.
        /// </summary>
        private static Task _pollingTask = null;
        /// <summary>
        /// Guards every read, change and replace of FILES_TO_DOWNLOAD.
        /// </summary>
        private static readonly object _fileWriteLock = new object();
        /// <summary>
        /// Guards moves between the dictionaries and the three-dictionary snapshot. It is always
        /// taken before _fileWriteLock, never inside it.
        /// </summary>
        private static readonly object _fileMoveLock = new object();
        #endregion
    }
}
