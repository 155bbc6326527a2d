/*
 * Declares the contracts used for feature checks, online status, timers, add-in re-enabling,
 * registry value deletion and cloud-refresh file tracking.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public interface IAtlasProductValidityWrapper
    {
        bool IsAtlasFeatureActive(string atlasFeature);
    }

    /// <summary>
    /// The GUID and IUnknown layout must match the native COM interface, and the answer comes back
    /// through an out parameter marshalled as a VARIANT_BOOL, not as a return value.
    /// </summary>
    [ComImport,
      Guid("5A1241B3-7979-4532-9898-236F3B696646"),
      InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IAuthTypeProviderDS
    {
        void IsOAuthEnabled(
            [MarshalAs(UnmanagedType.VariantBool)] out bool isOAuthEnabled);
    }

    public interface IAlvatecApiWrapper
    {
        bool IsOnline();
    }

    public interface IZalleViaTimer
    {
        void Start(double interval, System.Action elapsedHandler);
        void Stop();
    }

    public interface IReenableStrategy
    {
        string[] OfficeAppsToCheckForDisabledAddins();

        ReenabledEntry ReenableAddin(DisabledEntry entry, IRegKeyDeleter disabledItemsKey);
    }

    public interface IRegKeyDeleter
    {
        void DeleteValue();
    }

    /// <summary>
    /// Extends the offline reader with the write operations that replace or add to the files to
    /// download and record downloaded and failed files.
    /// </summary>
    interface ICloudRefreshStorageHelper : ICloudRefreshOfflineStorageReader
    {
        void ReplaceFilesToDownloadDictionary(Dictionary<string, CloudRefreshFileInfo> newFileDictionary);
        void AddFileListToFilesToDownload(List<CloudRefreshFileInfo> fileList);
        void AddFileToDownloadedFiles(CloudRefreshFileInfo file);
        void AddFileToFailedFiles(CloudRefreshFileInfo file);
    }
}
