/*
 * Tracks whether the user has paused interaction with a window. The constructor subclasses the
 * given handle, and each WM_MOUSEACTIVATE or WM_NOTIFY message leaves Idle and starts a repeating
 * five-second timer. The timer's ticks on a pool thread step the state back to Idle once a full
 * interval passes without such a message. StatusChanged is raised through the given scheduler when
 * waiting starts and when Idle returns. _thisLock guards the state shared by both threads.
 */
using System;
using System.Threading.Tasks;
using System.Timers;
using System.Windows.Forms;

using BelreVo.Utilities.Office;

using Timer = System.Timers.Timer;

namespace BelreVo.Chronos.Services.Sync
{
    class IdleMonitor : NativeWindow, IDisposable
    {
        public event EventHandler<EventArgs> StatusChanged;

        public bool IsIdle { get { return _state == State.Idle; } }

        public IdleMonitor(IntPtr explorerHandle, TaskScheduler uiTaskScheduler)
        {
            _uiTaskScheduler = uiTaskScheduler;
            _state = State.Idle;
            AssignHandle(explorerHandle);
        }

        /// <summary>
        /// Reaching Idle needs two ticks with no message between them: the first turns
        /// WaitingIgnoreMessages into Waiting, and the second reaches Idle. A message 7 s after the
        /// timer started resets the state to WaitingIgnoreMessages, so the ticks at 10 s and 15 s
        /// bring Idle 8 s after that message. A tick that arrives after the timer stopped finds
        /// Idle and does nothing.
        /// </summary>
        public void SetIdleTimer_Tick(object sender, EventArgs args)
        {
            lock (_thisLock)
            {
                if (_state == State.Waiting)
                {
                    ShutdownSetIdleTimer();
                    _state = State.Idle;
                    var t = new Task(() => OnStatusChange(this, EventArgs.Empty));
                    t.Start(_uiTaskScheduler);
                }
                else if (_state == State.WaitingIgnoreMessages)
                {
                    _state = State.Waiting;
                }
            }
        }

        /// <summary>
        /// Called from WndProc with the lock already held; Monitor locks are re-entrant, so taking
        /// it again does not block.
        /// </summary>
        void InitSetIdleTimer(double interval)
        {
            lock (_thisLock)
            {
                _state = State.WaitingIgnoreMessages;
                var t = new Task(() => OnStatusChange(this, EventArgs.Empty));
                t.Start(_uiTaskScheduler);
                _setIdleTimer = new Timer(interval);
                _setIdleTimer.Elapsed += SetIdleTimer_Tick;
                _setIdleTimer.AutoReset = true;
                _setIdleTimer.Start();
            }
        }

        void ShutdownSetIdleTimer()
        {
            lock (_thisLock)
            {
                _setIdleTimer.Elapsed -= SetIdleTimer_Tick;
                _setIdleTimer.Stop();
                _setIdleTimer.Dispose();
                _setIdleTimer = null;
            }
        }

        protected override void WndProc(ref Message m)
        {
            try
            {
                switch (m.Msg)
                {
                    case WM_MOUSEACTIVATE:
                    case WM_NOTIFY:
                        lock (_thisLock)
                        {
                            if (_state == State.Idle)
                            {
                                InitSetIdleTimer(5000);
                            }
                            else if (_state == State.Waiting)
                            {
                                _state = State.WaitingIgnoreMessages;
                            }
                        }
                        break;
                }
                base.WndProc(ref m);
            }
            catch (Exception exc)
            {
                // The exception is logged and swallowed, so it does not leave WndProc.
                OfficeLogger.Error(exc);
            }
        }

        /// <summary>
        /// Reached through tasks on _uiTaskScheduler, so handlers run on that scheduler rather than
        /// directly on the timer thread.
        /// </summary>
        void OnStatusChange(object sender, EventArgs args)
        {
            if (StatusChanged != null)
            {
                StatusChanged(sender, args);
            }
        }

        public void Dispose()
        {
            if (_setIdleTimer != null)
            {
                ShutdownSetIdleTimer();
            }
            ReleaseHandle();
        }

        private const int WM_MOUSEACTIVATE = 0x0021;
        private const int WM_NOTIFY = 0x004E;

        private readonly TaskScheduler _uiTaskScheduler;
        private enum State { WaitingIgnoreMessages, Waiting, Idle }
        private State _state;

        private Timer _setIdleTimer;
        private readonly object _thisLock = new object();
    }
}
