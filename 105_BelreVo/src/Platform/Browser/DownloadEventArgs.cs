namespace BelreVo.Platform.Browser {
    using System;
    using System.Collections.Generic;

    using BelreVo.Interop.Browser;

    /// <summary>
    /// EventArgs for the browser's DownloadSucceeded, DownloadCanceled, and DownloadFailed events.
    /// </summary>
    public class DownloadEventArgs : EventArgs {
        public string Filename { get; private set; }
        public string Status { get; private set; }
        public uint downloadID { get; private set; }
        public bool hasID { get; private set; }

        /// <summary>
        /// Use this constructor if you have a download ID.
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="status"></param>
        /// <param name="downloadID"></param>
        public DownloadEventArgs(string filename, DownloadStatus status, uint downloadID) {
            this.Filename = filename;

            // Any DownloadStatus other than these three makes the lookup throw
            // KeyNotFoundException.
            var statusToStringDict = new Dictionary<DownloadStatus, string> {
                { DownloadStatus.DOWNLOAD_SUCCEEDED, "succeeded"},
                { DownloadStatus.DOWNLOAD_CANCELED, "canceled"},
                { DownloadStatus.DOWNLOAD_FAILED, "failed"}
            };

            this.Status = statusToStringDict[status];
            this.downloadID = downloadID;
            this.hasID = true;
        }

        /// <summary>
        /// Use this constructor if you don't have a download ID.
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="status"></param>
        public DownloadEventArgs(string filename, DownloadStatus status) {
            this.Filename = filename;

            var statusToStringDict = new Dictionary<DownloadStatus, string> {
                { DownloadStatus.DOWNLOAD_SUCCEEDED, "succeeded"},
                { DownloadStatus.DOWNLOAD_CANCELED, "canceled"},
                { DownloadStatus.DOWNLOAD_FAILED, "failed"}
            };

            // downloadID is 0 here; check hasID rather than comparing the id with 0.
            this.Status = statusToStringDict[status];
            this.downloadID = 0;
            this.hasID = false;
        }
    }
}
