using System;
using System.Windows.Threading;
using System.Threading;
namespace EvtaTra.Utilities
{
    public static class MainThreadExecutor
    {
        #region statics
        //init
        public static void Init(StateHandler stateHandler)
        {
            _stateHandler = stateHandler ?? new DummyStateHandler();

            SetSynchronizationContext();
        }

        static StateHandler _stateHandler = new DummyStateHandler();

        /// <summary>
        /// grab the Current dispatcher once (prob first call from SyncExecute)
        /// </summary>
        static bool SetSynchronizationContext()
        {
            if (_mainDispatcher != null)
                return true;

            if (Thread.CurrentThread.GetApartmentState() != ApartmentState.STA)
            {
                Logger.LogError("Unable to set the main thread synchronization context because the current thread is not STA");
                return false;
            }

            _mainDispatcher = Dispatcher.CurrentDispatcher;
            return true;
        }
        #endregion
        #region other stuff
        static Dispatcher _mainDispatcher = null;

        //this basic-patern is probably overkill for this usage, but 
        //was aspecially helpful in debugging and tracing the execution 
        //of synchronized tasks, and, cross apartment COM objects
        public static void SyncExecute(Action action)
        {
            try
            {
                if (!SetSynchronizationContext())
                    throw new ApplicationException("Failed to post action to main thread.");

                var a = new Action(() => 
                {
                    using (_stateHandler.PushState())
                    {
                        action();
                    }
                });

                // On the main thread the action runs at once, as Invoke runs it there; from another
                // thread Invoke(Delegate, ...) waits for it (Mono's WindowsBase has no Invoke(Action)).
                if (_mainDispatcher.CheckAccess())
                    a();
                else
                    _mainDispatcher.Invoke((Delegate)a);
            }
            catch (Exception ex) { Logger.LogError(ex, 4); }

        }
/// <summary>
/// Used only when the Word hook is running on an STA thread to execute a function on a new STA thread to support calls from a different STA thread
/// </summary>
/// <param name="action">The function to execute on the new thread</param>
        public static void SyncExecuteOnNewStaThread(Action action)
        {
            try
            {
                Logger.LogDebug($"[SyncExecuteOnNewStaThread] ApartmentState: {Thread.CurrentThread.GetApartmentState()}", 4);
                VerifyDispatcher();

                var frame = new DispatcherFrame();

                _mainDispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                {
                    try
                    {
                        using (_stateHandler.PushState())
                        {
                            action();
                        }
                    }
                    finally
                    {
                        frame.Continue = false;
                    }
                }));

                Dispatcher.PushFrame(frame);
            }
            catch (Exception ex) { Logger.LogError(ex, 4); }
        }

        /// <summary>
        /// Used only when the Word hook is running on an STA thread to execute a function on a new STA thread to support calls from a different STA thread
        /// </summary>
        /// <typeparam name="T">Return type of the function being called</typeparam>
        /// <param name="action">The function to execute on the new thread</param>
        public static T SyncExecuteOnNewStaThread<T>(Func<T> action)
        {
            try
            {
                Logger.LogDebug($"[SyncExecuteOnNewStaThread] ApartmentState: {Thread.CurrentThread.GetApartmentState()}", 4);
                VerifyDispatcher();

                var frame = new DispatcherFrame();

                T retVal = default(T);

                _mainDispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                {
                    try
                    {
                        using (_stateHandler.PushState())
                        {
                            retVal = action();
                        }
                    }
                    finally
                    {
                        frame.Continue = false;
                    }
                }));

                Dispatcher.PushFrame(frame);

                return retVal;
            }
            catch (Exception ex)  {
                Logger.LogError(ex, 4);
                return default(T);
            }
        }


        static void VerifyDispatcher()
        {
            if (_mainDispatcher == null)
                throw new ApplicationException("No Dispatcher available in MainThreadExecutor");
        }


        public static bool AreOnStaThread
        {
            get
            {
                return Thread.CurrentThread.GetApartmentState() == ApartmentState.STA;
            }
        }

        /// <summary>
        /// Log a warning if the calling function is executing an an Multithreaded Apartment (MTA) thread.  Improper
        /// use of MTA threads can lead to problems with the Security Context and other issues
        /// </summary>
        /// <param name="stackTraceLevel">Extra frames to traceback, at minimum the following are kept and used: WarnIfMtaThread / Caller / Line Number call from</param>
        public static void WarnIfMtaThread(int stackTraceLevel = 0)
        {
            try
            {
                if (Thread.CurrentThread.GetApartmentState() != ApartmentState.STA)
                {
                    int stackFrameLevel = stackTraceLevel + Logger.CallingRoutineStackFrame;
                    Logger.LogError("Executing on MTA thread", stackFrameLevel);
                }
            }
            catch (Exception ex) { Logger.LogError(ex.Message); }
        }
        #endregion
    }
}
