/*
 * Hands out IStartupTimer objects for startup timing. One is a shared instance that does nothing,
 * and the other is a wrapper that forwards every property and snapshot call to a TokenTimer. The
 * wrapper keeps no timing state of its own. When its timing ends, PrintToLog checks the TokenTimer
 * out of the StartupTimingManager singleton, prints it to the startup log, and then seals it.
 * Dispose passes disposal on to the wrapped TokenTimer once.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;

namespace BelreVo.Platform.Application.ICS.General
{
    public static class StartupTimer
    {
        /// <summary>
        /// One instance is shared by every caller of None. Its auto-properties still store values,
        /// so a value set through one holder can be seen by all the others.
        /// </summary>
        private static readonly IStartupTimer _noOpTimer = new NoOpTimer();

        public static IStartupTimer None
        {
            get
            {
                Contract.Ensures(Contract.Result<IStartupTimer>() != null);
                return _noOpTimer;
            }
        }

        /// <summary>
        /// Every call builds a new wrapper around the given timer, and that wrapper disposes the
        /// timer when it is itself disposed.
        /// </summary>
        public static IStartupTimer Create(TokenTimer tokenTimer)
        {
            Contract.Requires(tokenTimer != null);
            Contract.Ensures(Contract.Result<IStartupTimer>() != null);

            return new TokenStartupTimer(tokenTimer);
        }

        private sealed class TokenStartupTimer : IStartupTimer, IDisposable
        {
            private readonly TokenTimer _tokenTimer;

            /// <summary>
            /// Records that Dispose has already run, so a repeated call does not dispose the
            /// TokenTimer twice.
            /// </summary>
            private bool IsDisposed { get; set; }

            public bool IsFendemexRunning
            {
                get { return _tokenTimer.IsFendemexRunning; }
                set { _tokenTimer.IsFendemexRunning = value; }
            }

            /// <summary>
            /// Maps onto the TokenTimer member spelled IsThirdpipeFailing.
            /// </summary>
            public bool IsThirdPipeFailing
            {
                get { return _tokenTimer.IsThirdpipeFailing; }
                set { _tokenTimer.IsThirdpipeFailing = value; }
            }

            public string ChartPath
            {
                get { return _tokenTimer.ChartPath; }
                set { _tokenTimer.ChartPath = value; }
            }

            public string Identifier
            {
                get { return _tokenTimer.Identifier; }
                set { _tokenTimer.Identifier = value; }
            }

            public string StylesetPath
            {
                get { return _tokenTimer.StylesetPath; }
                set { _tokenTimer.StylesetPath = value; }
            }

            public string StartupReason
            {
                get { return _tokenTimer.StartupReason; }
                set { _tokenTimer.StartupReason = value; }
            }

            public string HostProcess
            {
                get { return _tokenTimer.HostProcess; }
                set { _tokenTimer.HostProcess = value; }
            }

            public TokenStartupTimer(TokenTimer tokenTimer)
            {
                _tokenTimer = tokenTimer;
            }

            public void TagThread(ThreadTag tag)
            {
                _tokenTimer.TagThread(tag);
            }

            /// <summary>
            /// Returns the TokenTimer's own guard, so the timed scope ends when the caller disposes
            /// what it gets back.
            /// </summary>
            public IDisposable CreateSnapshotScopeGuard(string message, string token)
            {
                Contract.Requires(message != null);
                Contract.Requires(token != null);
                Contract.Ensures(Contract.Result<IDisposable>() != null);

                return _tokenTimer.CreateSnapshotScopeGuard(message, token);
            }

            public IDisposable CreateSnapshotScopeGuard(string message)
            {
                Contract.Requires(message != null);
                Contract.Ensures(Contract.Result<IDisposable>() != null);

                return _tokenTimer.CreateSnapshotScopeGuard(message);
            }

            /// <summary>
            /// Slice ids come from the TokenTimer, so uniqueness depends on that class.
            /// </summary>
            public int GenerateNewSectionSliceId()
            {
                return _tokenTimer.GenerateNewSectionSliceID();
            }

            public void TakeSnapshot(string message)
            {
                Contract.Requires(message != null);

                _tokenTimer.TakeSnapshot(message);
            }

            public void TakeSnapshot(string message, string token)
            {
                Contract.Requires(message != null);
                Contract.Requires(token != null);

                _tokenTimer.TakeSnapshot(message, token);
            }

            public void TakeSnapshot(string message, string token, int sliceId)
            {
                Contract.Requires(message != null);
                Contract.Requires(token != null);

            _tokenTimer.TakeSnapshot(message, token, sliceId);
            }

            /// <summary>
            /// The timer is checked out before printing and sealed after it. The log entry is named
            /// "Name.InstanceId", so a timer named Chart with instance 3 prints under "Chart.3".
            /// </summary>
            public void PrintToLog()
            {
                StartupTimingManager.StartupTimingManager.Instance.CheckOut(_tokenTimer);

                StartupTimingManager.StartupTimingManager.Instance.PrintToStartupLog(_tokenTimer,
                    TimingMode.Startup,
                    string.Format("{0}.{1}",_tokenTimer.Name,_tokenTimer.InstanceId),
                    PrintFlags.PrintByThreadsSectionsAndXml);

                _tokenTimer.SealTimer();
            }

            /// <summary>
            /// The flag is set only after the inner Dispose returns, so if that call throws, a
            /// later Dispose tries again.
            /// </summary>
            public void Dispose()
            {
                if (IsDisposed)
                {
                    return;
                }

                _tokenTimer.Dispose();
                IsDisposed = true;
            }
        }

        /// <summary>
        /// Keeps the IStartupTimer contract without recording anything: setters store values,
        /// snapshots are ignored, and guards are empty handles so the non-null postconditions still
        /// hold.
        /// </summary>
        private class NoOpTimer : IStartupTimer
        {
            public bool IsFendemexRunning { get; set; }
            public bool IsThirdPipeFailing { get; set; }
            public string ChartPath { get; set; }
            public string Identifier { get; set; }
            public string StylesetPath { get; set; }
            public string StartupReason { get; set; }
            public string HostProcess { get; set; }

            public void TagThread(ThreadTag tag) { }

            public IDisposable CreateSnapshotScopeGuard(string message, string token)
            {
                Contract.Requires(message != null);
                Contract.Requires(token != null);
                Contract.Ensures(Contract.Result<IDisposable>() != null);

                // A handle with an empty action gives callers something they can dispose in a
                // using block without any effect.
                return new DisposableHandle(() => {});
            }

            public IDisposable CreateSnapshotScopeGuard(string message)
            {
                Contract.Requires(message != null);
                Contract.Ensures(Contract.Result<IDisposable>() != null);

                return new DisposableHandle(() => {});
            }

            /// <summary>
            /// There are no real slices here, so every request gets 0.
            /// </summary>
            public int GenerateNewSectionSliceId()
            {
                return 0;
            }

            public void TakeSnapshot(string message)
            {
                Contract.Requires(message != null);
            }

            public void TakeSnapshot(string message, string token)
            {
                Contract.Requires(message != null);
                Contract.Requires(token != null);
            }

            public void TakeSnapshot(string message, string token, int sliceId)
            {
                Contract.Requires(message != null);
                Contract.Requires(token != null);
            }

            public void PrintToLog() {}
        }
    }
}
