/*
 * Immutable description of one drive item in a template-directory delta. It holds the item's ID,
 * whether it is a folder or was deleted, its full and download URLs, and a last-modified time that
 * may be null.
 */
using System;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
{
    public class TemplateDirDriveItem
    {
        public string Id { get; }
        public bool IsFolder { get; }
        public bool WasDeleted { get; }
        public string FullUrl { get; }
        public DateTimeOffset? LastModifiedDateTime { get; }
        public string DownloadUrl { get; }

        public TemplateDirDriveItem(
            string id, string fullUrl, DateTimeOffset? lastModifiedDateTime, string downloadUrl, bool isFolder, bool wasDeleted)
        {
            Id = id;
            FullUrl = fullUrl;
            LastModifiedDateTime = lastModifiedDateTime;
            DownloadUrl = downloadUrl;
            IsFolder = isFolder;
            WasDeleted = wasDeleted;
        }
    }
}
