using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Reflection;

namespace BelreVo.Interop.Browser
{
    /// <summary>
    /// Describes the state of a file download.
    /// </summary>
    public enum DownloadStatus
    {
        /// <summary>
        /// Starts at 0, so a default-initialized status reads as DOWNLOAD_PENDING.
        /// </summary>
        DOWNLOAD_PENDING,
        DOWNLOAD_IN_PROGRESS,
        DOWNLOAD_SUCCEEDED,
        DOWNLOAD_FAILED,
        DOWNLOAD_CANCELED,

        /// <summary>
        /// The names 069's download controller and progress window read the states by.
        /// </summary>
        DOWNLOAD_NOT_STARTED = DOWNLOAD_PENDING,
        DOWNLOAD_INPROGRESS = DOWNLOAD_IN_PROGRESS,
        DOWNLOAD_CANCELLED = DOWNLOAD_CANCELED,
        DLS_PENDING = DOWNLOAD_PENDING,
        DLS_IN_PROGRESS = DOWNLOAD_IN_PROGRESS,
        DLS_COMPLETE = DOWNLOAD_SUCCEEDED,
        DLS_FAILED = DOWNLOAD_FAILED,
        DLS_CANCELED = DOWNLOAD_CANCELED
    }

    /// <summary>
    /// Values run 0 through 8 with no gaps; the chained "+ 1" form and the implicit members both
    /// just take the next value.
    /// </summary>
    public enum DownloaderActionId
    {
        // Each app action should have a different ID, and they should be sequential with no gaps.
        DA_GET_DOWNLOAD_STATUS = 0,
        DA_GET_BYTES_DOWNLOADED = DA_GET_DOWNLOAD_STATUS + 1,
        DA_CANCEL_DOWNLOAD = DA_GET_BYTES_DOWNLOADED + 1,
        DA_GET_FILENAME = DA_CANCEL_DOWNLOAD + 1,
        DA_SET_FILENAME = DA_GET_FILENAME + 1,
        DA_GET_FILE_SIZE = DA_SET_FILENAME + 1,
        /// <summary>
        /// Takes the next value after DA_GET_FILE_SIZE (5), that is 6, which matches the DispId of
        /// GetHtmlTempDir.
        /// </summary>
        DA_HTML_TEMP_DIR,
        DA_GET_DOWNLOAD_ID,
        DA_SET_FILENAME_WITH_DIALOG
    }
    /// <summary>
    /// Starts at 1, unlike DownloaderActionId which starts at 0.
    /// </summary>
    public enum DownloaderEventId
    {
        // Each event should have a different ID, and they should be sequential with no gaps.
        DE_RECEIVED_DATA = 1,
        DE_DOWNLOAD_COMPLETED,
        DE_DOWNLOAD_CANCELED,
        DE_SET_FILE_NAME
    }

    /// <summary>
    /// Provides the methods and properties that let you interact with a file
    /// download, including the ability to cancel the download, get the download
    /// status or watch as the number of bytes downloaded increases.
    /// </summary>
    [ComImport]
    [Guid(@"CF12D9FD-D172-41C4-A268-F71514EEA8E8")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    [DefaultMember(@"GetDownloadStatus")]
    public interface IDownloader
    {
        /// <summary>
        /// DispId 0 makes this the default member, which is why DefaultMember names it; it also
        /// matches DA_GET_DOWNLOAD_STATUS = 0.
        /// </summary>
        [DispId(0)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetDownloadStatus([Out] out DownloadStatus status);
        /// <summary>
        /// Byte counts are unsigned 64-bit, so they can exceed 4 GB without wrapping.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1)]
        void GetBytesDownloaded([Out] out ulong bytesDownloaded);
        /// <summary>
        /// The flag is passed in, not returned, despite its name.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void CancelDownload([In] bool cancelSuccessful);
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetFilename([MarshalAs(UnmanagedType.BStr)] [Out] out string filename);
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetFilename([In] [MarshalAs(UnmanagedType.BStr)] string filename, [In] bool overwrite);
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetFileSize([Out] out ulong fileSize);
        [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetHtmlTempDir([Out, MarshalAs(UnmanagedType.BStr)] out string dir);
        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetDownloadId([Out] out uint downloadId);
        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetFilenameWithDialog([In, MarshalAs(UnmanagedType.BStr)] string filename, [In] bool overwrite);
    }
}
