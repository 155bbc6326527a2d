using BelreVo.LEO.CoiHook.Fql;
using BelreVo.Utilities.Atlas;
using System;
using System.Runtime.CompilerServices;
using ProgMeter = BelreVo.Utilities.OfficeProgressMeter.ProgressMeter;

namespace BelreVo.LEO.CoiHook
{
    using Interop = BelreVo.Interop.OfficeProgressMeter;

    /// <summary>
    /// Convenience class that wraps the common setup and teardown of the BelreVo.Utilities.OfficeProgressMeter.ProgressMeter class for LEO.
    /// Also provides methods for updating the progress meter.
    /// </summary>
    /// <remarks>
    /// This class assumes 5 steps and allocates progress towards tasks that match those steps.
    /// 1. Initial/Preparing. Only runs preparing workbook
    /// 2. Connecting, Logging In. This step always takes 5% progress. Only runs connecting and logging in
    /// 3. Find Codes. Searching for codes in highlighted cells
    /// 4. Queue Codes. Assess FDS tables/formulas for AMD and find dirty debt formulas
    /// 5. Updating Codes. Rest of the progress is allocated to this task. Update codes
    /// </remarks>
    internal class LeoProgressMeter : IDisposable
    {
        /// <summary>
        /// Notification of cancel request, which occurs in cases like the user
        /// clicking the cancel button on the progress-meter UI.
        /// </summary>
        public event EventHandler<EventArgs> Canceled;

        /// <summary>
        /// A handle to the ProgressMeter's window.
        /// </summary>
        public IntPtr WindowHandle => _progressMeter?.WindowHandle ?? System.IntPtr.Zero;
        /// <summary>
        /// Constructs the LeoProgressMeter.
        /// </summary>
        /// <param name="director">Instance of Director allowing access to Excel UI from the background code.</param>
        /// <param name="title">The title text of the progress-meter.</param>
        /// <param name="status">The initial status text displayed in the progress-meter.</param>
        /// <param name="fetcher">The class that will allow the progress meter to check for updates during FQL progress update events. Null if no progress updates are desired</param>
        /// <param name="initialState">The initial state of the operation</param>
        public LeoProgressMeter(BelreVo.Interop.CoiDirector.ICoiDirectorInternal director, string title, string status, Fql.IFqlHelper fetcher = null, State initialState = State.PreparingWorkbook)
        {
            // Stored before the handler lambdas below capture it; a null fetcher means pass
            // progress only moves through explicit UpdatePassProgress calls.
            _fetcher = fetcher;
            _progressMeter = new ProgMeter();

            //parent window for progress meter is optional
            int parent = 0;
            // The parent window is optional, so any failure from the director is logged and the
            // meter starts unparented with handle 0.
            try
            {
                parent = director.GetActiveWindow();
            }
            catch (Exception exp)
            {
                Log.Warn("Failed to get the active Excel window from Director. Will launch progress-meter without a parent.", exp);
            }
            var result = _progressMeter.Start(title, status, indeterminate: false, hwnd: parent, cancelable: true);
            // Start can report ERROR or USER_CANCEL; HandleResult logs the first and raises
            // Canceled for the second, but construction carries on either way.
            HandleResult(result);
            _state = initialState;
            // The first task is sized by ConnectingAllocation, so the preparing stage gets those 5
            // points until StartConnection finishes it.
            _tasks = new TaskedProgress(ConnectingAllocation, 0, (p) => _progressMeter.UpdateProgress(p));
            // The cancel relay is only hooked when Start returned OK, so after a failed start
            // cancellation is seen only through IsCanceled or later results.
            if (result == Interop.PROGRESSMETER_RESULT.OK)
            {
                // Re-raises with this instance as sender, so subscribers never see the underlying
                // ProgressMeter.
                _onCancelled = (sender, args) => { Canceled?.Invoke(this, EventArgs.Empty); };
                _progressMeter.OnCancelled += _onCancelled;
            }
            if (_fetcher != null)
            {
                _progressUpdate = (sender, args) =>
                {
                    // The fetcher's progress is capped at 100 before the byte cast, so values
                    // above 100 cannot wrap around to small numbers.
                    UpdatePassProgress((byte)Math.Min(100, args.Progress));
                };
                _fetcher.ProgressUpdate += _progressUpdate;
            }
        }

        /// <summary>
        /// Updates the progress meter to start connecting
        /// </summary>
        /// <param name="status">the status text to display</param>
        public void StartConnection(string status)
        {
            // Finishes the current task and opens the next one sized by the given allocation;
            // calling the Start methods out of order shifts which stage gets which share.
            _tasks.FinishTask(ConnectingAllocation);
            var result = _progressMeter.UpdateStatus(status);
            HandleResult(result);
            _state = State.StartConnecting;
        }

        /// <summary>
        /// Updates the progress meter to start finding formulas
        /// </summary>
        /// <param name="status">The text to use in the status bar</param>
        public void StartFinding(string status)
        {
            _tasks.FinishTask(FindingAllocation);
            var result = _progressMeter.UpdateStatus(status);
            HandleResult(result);
            _state = State.FindingCodes;
        }

        /// <summary>
        /// Updates the progress meter to start queuing codes, or initial processing of template
        /// </summary>
        /// <param name="status">the text to use in the status bar</param>

        public void StartQueueing(string status)
        {
            _tasks.FinishTask(QueueingAllocation);

            var result = _progressMeter.UpdateStatus(status);
            HandleResult(result);
            _state = State.QueueingCodes;
        }

        /// <summary>
        /// Updates the progress meter and status to start updating codes (RCODS) after the spread operation
        /// </summary>
        /// <param name="status">Status to display</param>
        /// <param name="numCodes">Total number of codes to update</param>
        /// <param name="numCodesInPass">The number of codes in the current pass</param>
        public void StartUpdating(string status, int numCodes, int numCodesInPass)
        {
            // A zero total would divide by zero in SetPass, so it is rejected before _numCodes is
            // set.
            if (numCodes <= 0) throw new ArgumentException("Number of formulas cannot be 0 or less");
            if (numCodesInPass < 0) throw new ArgumentException("Number of codes in current pass can not be negative");
            _state = State.UpdatingCodes;

            _numCodes = numCodes;
            // Must come after _numCodes is assigned because the pass allocation divides by it.
            SetPass(status, numCodesInPass);
        }

        /// <summary>
        /// Sets the completion values and status for a specific pass.
        /// </summary>
        /// <param name="status">Status to display</param>
        /// <param name="numCodesInPass">The number of codes in the current pass</param>
        public void SetPass(string status, int numCodesInPass)
        {
            //Decides the amount of progress allocated per pass based on the number of formulas in that pass and in proportion to the total number of formulas
            var allocation = UpdatingAllocation * numCodesInPass / _numCodes;
            _tasks.FinishTask(allocation);
            var result = _progressMeter.UpdateStatus(status);
            HandleResult(result);
        }

        /// <summary>
        /// Updates the progress meter of a pass using a byte from 0-100
        /// </summary>
        /// <param name="progress">progress of the task from 0-100</param>
        public void UpdatePassProgress(byte progress)
        {
            // Progress is 0-100 within the current task and is scaled by TaskedProgress into that
            // task's share of the bar.
            _tasks.UpdateTask(progress);
        }

        /// <summary>
        /// Updates the progress-meter's status without changing the current progress.
        /// </summary>
        /// <param name="status">The new status text to display.</param>
        public void UpdateStatus(string status)
        {
            var result = _progressMeter.UpdateStatus(status);
            HandleResult(result);
        }

        /// <summary>
        /// Checks if the LeoProgressMeter has been cancelled
        /// </summary>
        /// <returns></returns>
        public bool IsCanceled()
        {
            // Polling also raises Canceled, so a handler can run once per poll while the meter
            // stays cancelled.
            bool canceled = _progressMeter.IsCanceled();
            if (canceled)
            {
                Canceled?.Invoke(this, EventArgs.Empty);
            }
            return canceled;
        }

        /// <summary>
        /// Adds a warning to the progress meter, will be shown in the expanded view of the progress meter
        /// </summary>
        /// <param name="warning"></param>
        public void AddWarning(string warning)
        {
            _progressMeter.Warn(warning);
        }

        /// <summary>
        /// Closes the progress meter when the process is complete
        /// </summary>
        public void Complete()
        {
            // Only closes the window; event handlers stay attached until Dispose.
            _progressMeter.Complete(false);
        }

        /// <summary>
        /// CallerMemberName supplies the public method's name, so the log shows which step failed.
        /// </summary>
        private void HandleResult(Interop.PROGRESSMETER_RESULT result, [CallerMemberName] string memberName = "")
        {
            if (result == Interop.PROGRESSMETER_RESULT.ERROR)
            {
                Log.Error("Failure in LeoProgressMeter at " + memberName);
            }
            else if (result == Interop.PROGRESSMETER_RESULT.USER_CANCEL)
            {
                Canceled?.Invoke(this, EventArgs.Empty);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Dispose(bool disposing)
        {
            if (!disposing) return;
            // The flag is set only after cleanup succeeds, so a throwing teardown is logged and a
            // later Dispose tries it again.
            if (_disposed) return;//Don't dispose twice.
            try
            {
                if (_progressMeter != null)
                {
                    if (_onCancelled != null)
                    {
                        _progressMeter.OnCancelled -= _onCancelled;
                    }
                    // Complete is called here as well, so disposing after Complete closes the
                    // meter a second time.
                    _progressMeter.Complete(false);
                }

                if (_fetcher != null)
                {
                    // Unsubscribing stops the fetcher's event from keeping this instance alive and
                    // from driving a closed meter.
                    _fetcher.ProgressUpdate -= _progressUpdate;
                }
                _disposed = true;
            }
            catch (Exception exp)
            {
                Log.Error("Error disposing LeoProgressMeter", exp);
            }
        }

        ~LeoProgressMeter()
        {
            // Passes false, so the finalizer never touches the managed meter or fetcher; only
            // Dispose(true) detaches them.
            Dispose(false);
        }

        public enum State
        {
            /// <summary>
            /// Working on deactivation
            /// </summary>
            PreparingWorkbook,
            /// <summary>
            ///  Starting connection
            /// </summary>
            StartConnecting,
            /// <summary>
            /// Finding codes
            /// </summary>
            FindingCodes,
            /// <summary>
            /// Queueing codes
            /// </summary>
            QueueingCodes,
            /// <summary>
            /// Updating codes
            /// </summary>
            UpdatingCodes
        }


        /// <summary>
        /// 0 + 5 + 5 + 5 + 85 = 100. Any change to one allocation must be balanced by another so
        /// the bar still ends at 100.
        /// </summary>
        private const byte ProgressIncrement = 5;
        private const byte PreparingWorkbookAllocation = 0;
        private const byte ConnectingAllocation = ProgressIncrement;
        /// <summary>
        /// Finding and queueing share the same fixed step size as connecting.
        /// </summary>
        private const byte FindingAllocation = 5;
        private const byte QueueingAllocation = 5;
        private const byte UpdatingAllocation = 85;

        private readonly Utilities.OfficeProgressMeter.ProgressMeter _progressMeter;
        private Fql.IFqlHelper _fetcher;
        private EventHandler<Fql.ProgressUpdateEventArgs> _progressUpdate;
        private EventHandler<EventArgs> _onCancelled;
        private State _state;
        private int _numCodes;
        private TaskedProgress _tasks;

        private bool _disposed;
    }
}
