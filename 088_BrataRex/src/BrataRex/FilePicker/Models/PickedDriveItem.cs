/*
 * An item chosen in the file picker, constructible only inside this assembly. The id, drive id and
 * full path URL must be non-null or construction throws, while the download URL may be null.
 */
using System;

namespace BrataRex.FilePicker.Models
{
    public class PickedDriveItem
    {
        public string Id { get; private set; }

        public string DriveId { get; private set; }

        public string FullPathUrl { get; private set; }

        public string DownloadUrl { get; private set; }

        internal PickedDriveItem(string id, string driveId, string fullPathUrl, string downloadUrl)
        {
            Id = id ?? throw new ArgumentNullException(nameof(id));
            DriveId = driveId ?? throw new ArgumentNullException(nameof(driveId));
            FullPathUrl = fullPathUrl ?? throw new ArgumentNullException(nameof(fullPathUrl));
            DownloadUrl = downloadUrl;
        }
    }
}
