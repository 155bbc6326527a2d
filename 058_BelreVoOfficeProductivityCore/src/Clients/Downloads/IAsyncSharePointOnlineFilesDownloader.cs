/*
 * Contract for downloading a batch of URL-to-local-path pairs. It reports progress as a percentage
 * with a message and returns a success flag.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.Clients.Downloads;

public interface IAsyncSharePointOnlineFilesDownloader
{
    Task<bool> DownloadSharePointFilesAsync(IEnumerable<(string DownloadUrl, string TargetFullName)> filesToDownload, IProgress<(double ProgressValue, string ProgressMessage)> progress, CancellationToken cancellationToken = default);
}
