namespace BelreVo.Utilities.Atlas.Settings
{
    using System;
    using System.Runtime.InteropServices;
    using System.ServiceModel;

    using BelreVo.Interop.AtlasSettings;

    using Newtonsoft.Json;

    [ServiceContract]
    public interface IAtlasSettingsServer
    {
        [OperationContract]
        string GetSettings(string path);

        [OperationContract]
        string GetDefaults();

        [OperationContract]
        string GetValue(string path, string name);

        [OperationContract]
        void SetValue(string path, string name, string value);

        [OperationContract]
        void RestoreSingleDefault(string path, string name);

        [OperationContract]
        void RestoreDefaults(string path);

        [OperationContract]
        bool IsAlive();

        [OperationContract]
        int GetStatusCode();

        /// <summary>
        /// The start and end arguments are JSON strings. OperationStart returns the ID that
        /// OperationEnd must later receive.
        /// </summary>
        [OperationContract]
        string OperationStart(string serializedStartArgs);
        [OperationContract]
        void OperationEnd(string operationId, string serializedEndArgs);

        [OperationContract]
        string Command(string args);
    }

    /// <summary>
    /// Status returned from IsAlive.
    /// </summary>
    public enum ServerStatus
    {
        /// <summary>
        /// When the status hasn't been fetched
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// Probably the process has been killed or something...it wasn't alive enough to respond at all.
        /// </summary>
        Uninitialized = 1,

        /// <summary>
        /// Is running but not loaded all of the settings
        /// </summary>
        RunningButNotInitialized = 2,

        /// <summary>
        /// Server cannot load settings or connect to 3rd party stuff. The DLL should default settings and plow ahead.
        /// </summary>
        InFailureMode = 3,

        /// <summary>
        /// Things are working as expected.
        /// </summary>
        SuccessfullyInitialized = 4,

        /// <summary>
        /// Endpoint not found - error value that indicates the service itself isn't running
        /// </summary>
        EndpointNotFound = 5,
    }

    /// <summary>
    /// This is all of the different times we log - they're constant and based off of what products are logging
    /// mostly.
    /// </summary>
    public enum TimingEvent
    {
        #region Client init timings
        /// <summary>
        /// These values are fixed numbers, so existing entries must keep them and new entries take
        /// new numbers.
        /// </summary>
        ProcessStartTime = 0,
        StartServerFromClient = 1,
        FirstSetting = 2,
        #endregion

        #region Server timings
        ServerSideStartup = 3,
        ClrStartup = 5,
        AtlasSettingsServerPreLaunch = 6,
        AtlasSettingsServerRunning = 7,
        #endregion

        #region Bootstrapper timings
        ServerStartFromProcessLaunch = 4,
        #endregion
    }

    /// <summary>
    /// The public interface for a thread blocker obtained from the <see cref="SettingsClient"/>
    /// </summary>
    [Guid("7A627EEB-B440-4C03-9E8A-3A844DB8D63C")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComVisible(true)]
    public interface IThreadBlocker
    {
        /// <summary>
        /// Sets the blocking state of this thread
        /// </summary>
        /// <param name="shouldBlock">Whether we should block</param>
        void SetBlockingState(bool shouldBlock);
    }
}
