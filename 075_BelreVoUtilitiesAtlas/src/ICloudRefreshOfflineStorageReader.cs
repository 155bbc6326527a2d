using System.Collections.Generic;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Provides methods for retrieving offline storage data used during cloud refresh operations.
    /// </summary>
    public interface ICloudRefreshOfflineStorageReader
    {
        /// <summary>
        /// Each dictionary maps a string key to the CloudRefreshFileInfo for that file.
        /// </summary>
        Dictionary<string, CloudRefreshFileInfo> GetFilesToDownload();

        Dictionary<string, CloudRefreshFileInfo> GetDownloadedFiles();

        Dictionary<string, CloudRefreshFileInfo> GetFailedFiles();
    }
}
