/*
 * Result of a template-directory delta query. It holds the drive ID, the delta token that the
 * client methods accept on a later call, whether the result is a full enumeration, and the drive
 * items. By convention the first item is the root folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
{
    public class TemplateDirDelta
    {
        public string DriveId { get; }
        public string DeltaToken { get; }
        public bool IsFullEnumeration { get; }
        public IReadOnlyCollection<TemplateDirDriveItem> TemplateDirItems { get; }

        public TemplateDirDelta(string driveId, string deltaToken, bool isFullEnumeration, IReadOnlyCollection<TemplateDirDriveItem> templateDirItems)
        {
            DriveId = driveId;
            DeltaToken = deltaToken;
            IsFullEnumeration = isFullEnumeration;
            // Both constructors turn a null item list into an empty collection, so
            // TemplateDirItems is never null after construction.
            TemplateDirItems = templateDirItems ?? Array.Empty<TemplateDirDriveItem>();
        }

        [JsonConstructor]
        // ReSharper disable once UnusedMember.Local
        public TemplateDirDelta
            (string driveId, string deltaToken, bool isFullEnumeration, IEnumerable<TemplateDirDriveItem> templateDirItems)
        {
            DriveId = driveId;
            DeltaToken = deltaToken;
            IsFullEnumeration = isFullEnumeration;
            TemplateDirItems = templateDirItems?.ToList() ?? new List<TemplateDirDriveItem>();
        }

        public TemplateDirDriveItem GetRootFolderDriveItemOrNull()
        {
            // Returns null when the item list is empty.
            return TemplateDirItems?.FirstOrDefault(); // The first drive item is by convention the root folder.
        }
    }
}
