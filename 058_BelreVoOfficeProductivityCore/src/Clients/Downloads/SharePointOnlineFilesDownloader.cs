/*
 * Downloads a batch of files from URLs to local paths concurrently and returns whether every entry
 * succeeded. DownloadSharePointFilesAsync validates the list, then logs and drops entries with a
 * blank URL or target. It starts one HandleFetchFileTaskAsync per remaining entry. Each task
 * creates the target folder through EnsureDirectoryExists, whose lock covers concurrent downloads,
 * then streams the response into the file via DownloadFileAsync. Every finished task bumps a
 * shared counter and reports a percentage through the Progress replay reporter, to which the
 * caller's reporter is subscribed.
 */
using EvtaTra.Utilities;

using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.Clients.Downloads;

public class SharePointOnlineFilesDownloader : IAsyncSharePointOnlineFilesDownloader
{
    private readonly object _folderCreationLock = new();
    private readonly HttpClient _httpClient;
    private readonly IFileSystem _fileSystem;

    /// <summary>
    /// Parameterless constructor builds its own HttpClient and a real FileSystem.
    /// </summary>
    public SharePointOnlineFilesDownloader() : this(new HttpClient(), new FileSystem())
    {
    }

    /// <summary>
    /// Forwards to whichever reporter was last subscribed, and Subscribe replays the latest cached
    /// update if one exists. Unsubscribe is not called in this class, so the cached update stays
    /// after a batch ends.
    /// </summary>
    public ReplayProgress<(double progressValue, string progressMessage)> Progress { get; } = new();

    public SharePointOnlineFilesDownloader(HttpClient httpClient, IFileSystem fileSystem)
    {
        _httpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
        _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));
    }

    public async Task<bool> DownloadSharePointFilesAsync(IEnumerable<(string DownloadUrl, string TargetFullName)> filesToDownload, IProgress<(double ProgressValue, string ProgressMessage)> progress, CancellationToken cancellationToken = default)
    {
        // Starts true and only ever flips to false, so any skipped entry, fault or cancellation
        // makes the whole call return false.
        bool result = true;

        if (filesToDownload is null)
        {
            throw new ArgumentNullException(nameof(filesToDownload));
        }

        // Materializes the sequence once, reusing it when it is already an array, so it is not
        // enumerated repeatedly.
        var urlsToDownload = filesToDownload as (string DownloadUrl, string TargetFullName)[] ?? filesToDownload.ToArray();
        // An empty list, or one where every URL is blank, is treated as a missing argument and
        // throws rather than returning false.
        if (!urlsToDownload.Any() || urlsToDownload.All(x => string.IsNullOrWhiteSpace(x.DownloadUrl)))
        {
            throw new ArgumentNullException(nameof(filesToDownload));
        }

        // Blank entries are logged by index and mark the result false but do not stop the batch.
        // The target is checked first, so an entry blank in both fields logs only the target
        // message.
        for (int i = 0; i < urlsToDownload.Length; i++)
        {
            if (string.IsNullOrWhiteSpace(urlsToDownload[i].TargetFullName))
            {
                Logger.LogError($"TargetFullName #{i} in downloadUrls list is empty");
                result = false;
            }
            else if (string.IsNullOrWhiteSpace(urlsToDownload[i].DownloadUrl))
            {
                Logger.LogError($"DownloadUrl #{i} in downloadUrls list is empty");
                result = false;
            }
        }

        // Checked after validation, so validation errors are still logged, and before any download
        // starts.
        cancellationToken.ThrowIfCancellationRequested();

        // Drops the invalid entries. totalFiles counts only what is actually downloaded, so
        // percentages are relative to those entries.
        urlsToDownload = urlsToDownload.Where(
                tuple =>
                    !string.IsNullOrWhiteSpace(tuple.TargetFullName) &&
                    !string.IsNullOrWhiteSpace(tuple.DownloadUrl))
            .ToArray();
        var totalFiles = urlsToDownload.Length;
        var downloadedFiles = 0;

        Progress?.Subscribe(progress);

        // ToArray starts every download at once. Each finished task increments the shared counter
        // and reports 100 * done / total with that file's target path. For example, the third of
        // four finished files reports 75.0.
        var tasks = Enumerable.Range(0, totalFiles)
            .Select(
                index => HandleFetchFileTaskAsync(
                    urlsToDownload[index],
                    () =>
                    {
                        Interlocked.Increment(ref downloadedFiles);
                        Progress?.Report((100.0 * downloadedFiles / totalFiles, urlsToDownload[index].TargetFullName));
                    },
                    cancellationToken))
            .ToArray();

        try
        {
            // A fault or cancellation in any task makes WhenAll throw. The catch logs only that
            // first exception; the loop below logs each faulted task's inner exceptions.
            await Task.WhenAll(tasks);
        }
        catch (Exception e)
        {
            result = false;
            Logger.LogError(e.Message, e);
        }

        // Cancellation and failed downloads both surface as task exceptions here, after being
        // logged per file.
        foreach (var ex in tasks.Where(x => x.Exception != null))
        {
            result = false;
            foreach (var e in ex.Exception?.InnerExceptions?.ToArray() ?? Array.Empty<Exception>())
            {
                Logger.LogError(e.Message, e);
            }
        }

        return result;
    }

    /// <summary>
    /// Failures and cancellation are logged and rethrown; sibling downloads still continue
    /// because the caller awaits every task.
    /// </summary>
    internal virtual async Task HandleFetchFileTaskAsync((string DownloadUrl, string TargetFullName) fileDownloadUrl, Action? onProgress, CancellationToken cancellationToken = default)
    {
        try
        {
            // The folder is created before the request, so a failed download can leave an empty
            // folder behind.
            EnsureDirectoryExists(fileDownloadUrl.TargetFullName);

            await DownloadFileAsync(fileDownloadUrl.DownloadUrl, fileDownloadUrl.TargetFullName, cancellationToken);
        }
        catch (OperationCanceledException e)
        {
            Logger.LogInfo($"File '{fileDownloadUrl.TargetFullName}' retrieval cancelled: ", e);
            throw;
        }
        catch (Exception e)
        {
            Logger.LogError($"File '{fileDownloadUrl.TargetFullName}' retrieval failed: ", e);
            throw;
        }
        finally
        {
            // Runs in finally, so failed and cancelled files also advance the counter, letting the
            // percentage reach 100.
            onProgress?.Invoke();
        }
    }

    internal virtual void EnsureDirectoryExists(string destinationFileFullName)
    {
        if (string.IsNullOrWhiteSpace(destinationFileFullName))
        {
            throw new ArgumentNullException(nameof(destinationFileFullName));
        }

        var directoryName = Path.GetDirectoryName(destinationFileFullName);

        // A bare file name such as "report.pptx" yields an empty directory name and is rejected
        // here.
        if (string.IsNullOrWhiteSpace(directoryName))
        {
            throw new ArgumentException("Unable to get directory name from full path", nameof(destinationFileFullName));
        }

        // This guards against a race condition in which two downloader threads attempt to create the same directory
        // at the same time, which results in a thrown IOException
        // We can't identify this exception because we cannot look at its Win32 error code
        lock (_folderCreationLock)
        {
            if (!_fileSystem.Directory.Exists(directoryName))
            {
                _fileSystem.Directory.CreateDirectory(directoryName);
            }
        }
    }

    internal virtual async Task DownloadFileAsync(string downloadUrl, string destinationFilePath, CancellationToken cancellationToken = default)
    {
        cancellationToken.ThrowIfCancellationRequested();

        using var response = await _httpClient.GetAsync(downloadUrl, cancellationToken);
        // A non-success status throws before the file is opened, so no file is created or
        // overwritten for that entry.
        response.EnsureSuccessStatusCode();

        // FileMode.Create truncates any existing file at the same path.
        using var fileStream = _fileSystem.FileStream.New(destinationFilePath, FileMode.Create, FileAccess.Write);
        await response.Content.CopyToAsync(fileStream);
    }
}
