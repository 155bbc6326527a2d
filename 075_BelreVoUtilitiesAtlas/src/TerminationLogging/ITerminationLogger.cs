using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    /// <summary>
    /// Discoverable termination logger service to be instantiated via .NET COM visibility. Must support the audit for an abnormally terminated Belrevo for
    /// Office Application.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("E8E88518-7C67-4C66-A5E9-F31FEDF40E9E")]
    public interface ITerminationLogger
    {
        /// <summary>
        /// Record a BelreVo for Office Application to the Registry in order to check on a standalone termination logger service
        /// </summary>
        /// <param name="processId">PID to be recorded</param>
        /// <param name="applicationName">Human-readable name of the BelreVo For Office application (e.g. "Microsoft Excel")</param>
        /// <param name="applicationVersion">Major version of the application (eg., "14.0" or "15.0")</param>
        /// <param name="applicationBitness">"32" or "64"</param>
        void RecordAppStartInfo(int processId, string applicationName, string applicationVersion, string applicationBitness);

        /// <summary>
        /// Clear a BelreVo for Office entry from the Registry when the application session is terminated (not abnormally)
        /// </summary>
        /// <param name="processId"></param>
        void ClearAppStartInfo(int processId);

        /// <summary>
        /// Goes through BelreVo for Office application registry logs, checks if still running, and if not sees if the application crashed or just terminated and or the user force terminated
        /// </summary>
        void LogAndClearOrphanedProcesses();
    }
}
