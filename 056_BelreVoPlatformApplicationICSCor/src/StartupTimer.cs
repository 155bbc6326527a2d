using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using System.Threading;
using System.Timers;

using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Platform core StartupTimer
    /// </summary>
    public interface IStartupTimer
    {
        #region Properties

        /// <summary>
        /// Is fendemex running? This is run from bsmart.
        /// </summary>
        bool IsFendemexRunning { get; set; }

        /// <summary>
        /// Is the third consecutive pipe for the fendemex process failing.
        /// This is run from bsmart.
        /// </summary>
        bool IsThirdPipeFailing { get; set; }

        /// <summary>
        /// The chart path, useful for retrieving the bigboy. This is run fromm bsmart.
        /// </summary>
        string ChartPath { get; set; }

        /// <summary>
        /// The identifier for this instance of command center, if available.
        /// This is run from bsmart.
        /// </summary>
        string Identifier { get; set; }

        /// <summary>
        /// The stylefile path that was used for this instance of command center startup, if available.
        /// </summary>
        string StylesetPath { get; set; }

        /// <summary>
        /// The startup reason for the startup used in for this instance of command center.
        /// </summary>
        string StartupReason { get; set; }

        /// <summary>
        /// The process's host application, read logically from the command line.
        /// </summary>
        string HostProcess { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Tag a thread.
        /// </summary>
        /// <param name="tag">The tag.</param>
        void TagThread(ThreadTag tag);

        /// <summary>
        /// Creates and starts a Snapshot Scope Guard that always take an exit Snapshot when instance is disposed.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="token">The token info.</param>
        /// <returns>The IDisposable scope guard.</returns>
        [SuppressMessage("ReSharper", "StringLiteralTypo", Justification = "The message is not worthy of localization yet.")]
        IDisposable CreateSnapshotScopeGuard(string message, string token);

        /// <summary>
        /// Creates and starts a Snapshot Scope Guard that always take an exit Snapshot when instance is disposed.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns>The IDisposable scope guard.</returns>
        [SuppressMessage("ReSharper", "StringLiteralTypo", Justification = "The message is not worthy of localization yet.")]
        IDisposable CreateSnapshotScopeGuard(string message);

        /// <summary>
        /// Generates a new section slice ID for transferring into sections and the StartupTimer
        /// so that the run-time can be calculated even though it can be in different sections.
        /// </summary>
        /// <returns>The new section slice ID.</returns>
        [SuppressMessage("ReSharper", "StringLiteralTypo", Justification = "The message is not worthy of localization yet.")]
        int GenerateNewSectionSliceId();

        /// <summary>
        /// Take a snapshot for the message.
        /// </summary>
        /// <param name="message">The message.</param>
        [SuppressMessage("ReSharper", "StringLiteralTypo", Justification = "The message is not worthy of localization yet.")]
        void TakeSnapshot(string message);

        /// <summary>
        /// Take a snapshot for the message with token info.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="token">The token info.</param>
        [SuppressMessage("ReSharper", "StringLiteralTypo", Justification = "The message is not worthy of localization yet.")]
        void TakeSnapshot(string message, string token);

        /// <summary>
        /// Take a snapshot for the message with token info and a sliceId.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="token">The token info.</param>
        /// <param name="sliceId">The slice ID.</param>
        [SuppressMessage("ReSharper", "StringLiteralTypo", Justification = "The message is not worthy of localization yet.")]
        void TakeSnapshot(string message, string token, int sliceId);

        /// <summary>
        /// Print the timers to the file.
        /// </summary>
        void PrintToLog();

        #endregion
    }

    /// <summary>
    /// A database of the token timers per appliation instance.  This stores the timer information collected for each token.  
    /// Each instance of the application will only have one token timer which was associated with its respective guid.  The database is static so that the information 
    /// can be used across the whole application.  This will store the data in a concurrent dictionary where the guid is a key to an internal dictionary that will 
    /// store the token timers with a string as the key.
    /// This is a thread safe database.
    /// </summary>
    public interface ITokenTimerDatabasePrinter
    {
        /// <summary>
        /// Prints the token timer database to an overall-expert file.  This uses a StringBuilder so we can have the data printed without holding a lock when being written to disk.
        /// </summary>
        /// <param name="database">The current database for this application.</param>
        /// <param name="instanceId">The current instance within the application.</param>
        /// <param name="guid">The guid for the current process.  Used to label that specific guid.</param>
        void Print(TokenTimerDatabase database, int instanceId, Guid guid);
    }

    /// <summary>
    /// Thread tags for thread typing in timing
    /// </summary>
    public enum ThreadTag
    {
        /// <summary>
        /// UI thread tag
        /// </summary>
        UIThread,

        /// <summary>
        /// Model thread tag
        /// </summary>
        ModelThread,

        /// <summary>
        /// Agnostic thread tag
        /// </summary>
        AgnosticThread
    }
}
