/*
 * Carries the data for each stage of a download raised through the JavaScript API, with one
 * EventArgs class per stage: before download, started, updated, succeeded, failed and canceled.
 * Every class takes all of its values in its constructor and exposes them through properties with
 * private setters, so a handler gets a fixed snapshot it cannot alter. The only member all six
 * classes share is downloadID, a uint, which is the value a handler can use to tie the stages of
 * one download together.
 */
namespace BelreVo.Platform.Browser {
    using System;

    using BelreVo.Interop.Browser;

    /// <summary>
    /// EventArgs per JSAPI event type
    /// </summary>

    /// <summary>
    /// <see cref="CSharpBrowserHost.OnJSBeforeDownload"/>
    /// </summary>
    public class JSBeforeDownloadEventArgs : EventArgs {
        public String Filename { get; private set; }
        /// <summary>
        /// Holds the full size as an unsigned 64-bit count, so files past 4 GB fit.
        /// JSDownloadUpdatedEventArgs reports bytesDownloaded in the same width.
        /// </summary>
        public UInt64 Filesize { get; private set; }

        public uint downloadID { get; private set; }
        /// <summary>
        /// Unlike the later stages, this class also hands over the downloader object and a
        /// return-value callback, so a handler at this point receives both.
        /// </summary>
        public IDownloader downloader { get; private set; }
        public ReturnValueCallback rvalCallback { get; private set; }

        public JSBeforeDownloadEventArgs(string filename, ulong fileSize, uint downloadID, IDownloader downloader,
                                            ReturnValueCallback rvalCallback) {
            this.Filename = filename;
            this.Filesize = fileSize;
            this.downloadID = downloadID;
            this.downloader = downloader;
            this.rvalCallback = rvalCallback;
        }
    }

    /// <summary>
    /// <see cref="CSharpBrowserHost.OnJSDownloadStarted"/>
    /// </summary>
    public class JSDownloadStartedEventArgs : EventArgs {
        public uint downloadID { get; private set; }
        public string downloadFile { get; private set; }

        /// <summary>
        /// The fileName argument is stored under the property name downloadFile, not Filename as in
        /// JSBeforeDownloadEventArgs.
        /// </summary>
        public JSDownloadStartedEventArgs(uint downloadID, string fileName) {
            this.downloadID = downloadID;
            downloadFile = fileName;
        }
    }

    /// <summary>
    /// <see cref="CSharpBrowserHost.OnJSDownloadFailed"/>
    /// </summary>
    public class JSDownloadFailedEventArgs : EventArgs {
        public uint downloadID { get; private set; }

        public JSDownloadFailedEventArgs(uint downloadID) {
            this.downloadID = downloadID;
        }
    }

    /// <summary>
    /// <see cref="CSharpBrowserHost.OnJSDownloadCanceled"/>
    /// </summary>
    public class JSDownloadCanceledEventArgs : EventArgs {
        public uint downloadID { get; private set; }

        public JSDownloadCanceledEventArgs(uint downloadID) {
            this.downloadID = downloadID;
        }
    }

    /// <summary>
    /// <see cref="CSharpBrowserHost.OnJSDownloadSucceeded"/>
    /// </summary>
    public class JSDownloadSucceededEventArgs : EventArgs {
        public uint downloadID { get; private set; }
        public ReturnValueCallback rvalCallback { get; private set; }

        public JSDownloadSucceededEventArgs(uint downloadID, ReturnValueCallback rvalCallback) {
            this.downloadID = downloadID;
            this.rvalCallback = rvalCallback;
        }
    }

    /// <summary>
    /// <see cref="CSharpBrowserHost.OnJSDownloadUpdated"/>
    /// </summary>
    public class JSDownloadUpdatedEventArgs : EventArgs {
        public uint downloadID { get; private set; }
        public UInt64 bytesDownloaded { get; private set; }

        public JSDownloadUpdatedEventArgs(uint downloadID, ulong bytesDownloaded) {
            this.downloadID = downloadID;
            this.bytesDownloaded = bytesDownloaded;
        }
    }
}
