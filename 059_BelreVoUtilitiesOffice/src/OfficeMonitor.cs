/*
 * Polls on a thread-pool timer and moves each tick onto the thread whose SynchronizationContext
 * was captured at construction. Each tick first checks HaveEventListeners and then posts
 * MainThreadPollingCallback. That callback skips its work when this monitor is suspended or
 * polling is paused globally; otherwise it confirms an STA thread and calls the subclass's
 * OnPollCallback. Suspension is represented by a null TimerDelegate, and PollingStateLock guards
 * the timer and the delegate against concurrent start, stop and reads. ForceRefresh runs the same
 * main-thread callback directly on the caller's thread.
 */
using System;
using System.Threading;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office
{
    public abstract class OfficeMonitor:IDisposable
      {
        protected TimerCallback 
           TimerDelegate;

        protected Timer 
           PollingTimer;

        private SynchronizationContext   
            _synchronizationContext;

        /// <summary>
        /// Set once Dispose has finished, so any later Dispose call returns immediately.
        /// </summary>
        protected bool 
            _completedShutDown;

        /// <summary>
        /// Static, so setting it pauses the poll work of every monitor at once; the timers keep
        /// ticking and posting.
        /// </summary>
        public static bool 
            IsPollingPaused;

        protected readonly object 
            PollingStateLock = new object();

        #region Polling Stop/Start
        public OfficeMonitor()
        {
            // The monitor must be constructed on the thread that should receive poll callbacks,
            // because every tick posts to the context captured here.
            StoreSynchronizationContext();
        }

        public bool IsSuspended
        {
            get
            {
                lock (PollingStateLock)
                {
                    // A null delegate means no timer is running; StopPolling clears it and
                    // StartPolling sets it.
                    return TimerDelegate == null;
                }
            }

            set
            {
                if (value) // == true
                    StopPolling();
                else
                    StartPolling();
            }
        }

        /// <summary>
        /// Manually trigger a re-query of the active window.
        /// </summary>
        public void ForceRefresh()
        {
            // Runs synchronously on the caller's thread. Off an STA thread, ConfirmMainThread
            // throws and the error is only logged.
            MainThreadPollingCallback();
        }

        protected abstract void OnPollCallback();
        protected abstract bool HaveEventListeners { get; }
        protected abstract int PollFrequency { get; }

        private const string 
            RegistryPath                = "OfficeIntegration",
            SelectionChangeDelayInMillisecondsSettingName = "SelectionChangeDelayInMilliseconds";

        private const int 
            DefaultSelectionChangeDelayInMilliseconds     = 300;

        /// <summary>
        /// Read from the registry on every access, so a changed setting is seen on the next read.
        /// Falls back to 300 ms when the value is absent.
        /// </summary>
        protected  int SelectionChangeDelayInMilliseconds
        {
            get 
            {
               if (RegistryHelper.RegistrySettingExists(
                    RegistryPath,
                    SelectionChangeDelayInMillisecondsSettingName))
                   return RegistryHelper.GetRegistryIntSetting(
                               RegistryPath,
                               SelectionChangeDelayInMillisecondsSettingName);

                return DefaultSelectionChangeDelayInMilliseconds;
            }
        }

        protected void StartPolling()
        {
            lock (PollingStateLock)
            {
                // Stopping first ensures at most one timer exists. The lock is re-entrant, so the
                // nested lock inside StopPolling does not block.
                StopPolling();

                TimerDelegate = PollingTimerCallback;

                // A due time of 0 makes the first tick fire at once, and then every PollFrequency
                // milliseconds.
                PollingTimer =
                    new Timer(TimerDelegate, null,
                              0, PollFrequency);
            }
        }

        protected void StopPolling()
        {
            lock (PollingStateLock)
            {
                if (PollingTimer != null)
                {
                    // Disabling the timer before disposing it stops further ticks. A tick that was
                    // already queued or posted can still arrive, which is why the main-thread
                    // callback checks IsSuspended again.
                    PollingTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    PollingTimer.Dispose();
                    PollingTimer = null;
                }

                TimerDelegate = null;
            }
        }
        #endregion

        private void PollingTimerCallback(object stateInfo)
        {
            try
            {
                // No post is made while nobody listens, so an idle monitor costs only the timer
                // tick.
                if (!HaveEventListeners) return;
                
                // If no context was captured at construction, this call throws on every tick and
                // the exception is logged.
                _synchronizationContext.Post(o => MainThreadPollingCallback(),null);
            }catch(Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        private void MainThreadPollingCallback()
        {
            try
            {
                if (IsSuspended)
                {
                    return;
                }
                
                if (IsPollingPaused)
                {
                    return;
                }

                ConfirmMainThread();
                OnPollCallback();
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        protected static bool OnMainThread
        {
            get
            {
                // An STA apartment state is taken as the sign of being on the main thread.
                return Thread.CurrentThread.GetApartmentState() ==
                       ApartmentState.STA;
            }
        }

        protected static void ConfirmMainThread()
        {
            if (!OnMainThread)
                throw new ThreadStateException("Need to be executing on STA thread for this operation: Currently on " + CurrentThreadInfo());
        }
        
        protected static string CurrentThreadInfo()
        {
            var thread = Thread.CurrentThread;
            return String.Format("ID: {0}, Apt: {1}", thread.ManagedThreadId,
                                 thread.GetApartmentState());
        }

     

        #region Internals
        protected void StoreSynchronizationContext()
        {
            ThreadUtils.ValidateCurrentSynchronizationContext();

            if (SynchronizationContext.Current == null)
            {
                // The field stays null in this case, which the timer callback then reports on each
                // tick.
                OfficeLogger.Error("SynchronizationContext.Current is null");
                return;
            }
            _synchronizationContext = SynchronizationContext.Current;
        }

        #endregion
        #region Shutdown
        public void Dispose()
        {
            if (_completedShutDown) return;

            StopPolling();
            
            // Runs after the timer is stopped, giving subclasses a place to release their own
            // resources.
            OnDispose();

            _completedShutDown = true;
        }

        protected virtual void OnDispose()
        {}
        #endregion
    }
}
