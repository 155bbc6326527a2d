/*
 * Contract for SharePoint Online lookups. It gets file info by drive and item id, the latest file
 * version from a sharing URL, and template folder deltas.
 */
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models;

using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline;

public interface ISharePointOnlineClient
{
    Task<FileInfo?> GetFileInfoAsync(string driveId, string itemId, CancellationToken token = default);
    Task<LatestVersionFile?> GetLatestVersionFileAsync(string sharingUrl, bool silent = false, CancellationToken token = default);
    /// <summary>
    /// Deltas are addressed either by sharing URL or by drive and folder id. The delta token and
    /// extension filter default to empty strings, not null.
    /// </summary>
    Task<TemplateDirDelta?> GetTemplateDirDeltaAsync(string sharingUrl, string? deltaToken = "", string? extensionFilter = "", CancellationToken token = default);
    Task<TemplateDirDelta?> GetTemplateDirDeltaAsync(string driveId, string folderId, string? deltaToken = "", string? extensionFilter = "", CancellationToken token = default);
}
