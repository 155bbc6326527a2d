/*
 * Captures the SynchronizationContext of an STA thread once, then marshals callbacks to it with
 * Post, which is asynchronous, or Send, which is synchronous. Init or InitializeIfNotReady must
 * first run on that STA thread while SynchronizationContext.Current is set. Until then, Post and
 * Send log an error and run the callback inline on the calling thread. Every public member logs
 * exceptions instead of throwing, including those from a callback run inline.
 */
using System;
using System.Threading;

namespace BelreVo.Utilities.Atlas
{
    public class MainThread
    {
        /// <summary>
        /// Guards both _mainThreadInitialized and _mainThread, which are set together under this
        /// lock, so IsReady never sees one set without the other.
        /// </summary>
        private static readonly object _mainThreadInitLock = new object();
        private static bool _mainThreadInitialized = false;
        private static SynchronizationContext _mainThread = null;

        public static void Init()
        {
            try
            {
                InitializeSynchronizationContext();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// When the context is ready, this returns without waiting for the callback. When it is
        /// not, the callback runs before returning, so callers cannot rely on it being deferred.
        /// </summary>
        public static void Post(SendOrPostCallback callback, object state = null)
        {
            try
            {
                if (IsReady)
                {
                    _mainThread.Post(callback, state);
                }
                else
                {
                    Log.Error($"No main synchronization context detected, invoking on current thread ({CurrentThreadType}).");
                    callback(state);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Waits for the callback to finish on the captured context. Any exception that reaches
        /// this method is logged and not rethrown.
        /// </summary>
        public static void Send(SendOrPostCallback callback, object state = null)
        {
            try
            {
                if (IsReady)
                {
                    _mainThread.Send(callback, state);
                }
                else
                {
                    Log.Error($"No main synchronization context detected, invoking on current thread ({CurrentThreadType}).");
                    callback(state);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        public static bool IsReady
        {
            get
            {
                try
                {
                    lock (_mainThreadInitLock)
                    {
                        return _mainThreadInitialized && _mainThread != null;
                    }
                }
                catch (Exception ex)
                {
                    Log.Error(ex);
                    return false;
                }
            }
        }

        /// <summary>
        /// If SynchronizationContext.Current is not initialized, and the call is
        /// made on an STA thread, returns IsReady after initialization attempt.
        /// If SynchronizationContext.Current is null and the call is NOT made on
        /// an STA thread, or there is another error, returns false.
        /// </summary>
        public static bool InitializeIfNotReady()
        {
            try
            {
                if (IsReady) return true;
                // A caller that is not on an STA thread gets false without attempting Init, which
                // leaves capture to a later call from an STA thread.
                if (!IsOnStaThread)
                {
                    Log.Error($"First call to uninitialized MainThread must be on a STA thread.");
                    return false;
                }
                // Init swallows its own failures, so success is judged by reading IsReady again.
                Init();
                return IsReady;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        private static bool IsOnStaThread
        {
            get { return Thread.CurrentThread.GetApartmentState() == ApartmentState.STA; }
        }

        private static string CurrentThreadType
        {
            get { return IsOnStaThread ? "STA" : "MTA"; }
        }

        /// <summary>
        /// The STA check runs before the lock is taken, and _mainThreadInitialized is checked again
        /// inside it, so concurrent callers capture a context at most once and later calls keep the
        /// first one.
        /// </summary>
        private static void InitializeSynchronizationContext()
        {
            try
            {
                if (!IsOnStaThread)
                {
                    Log.Error("This is not being called from the main UI thread");
                    return;
                }
                lock (_mainThreadInitLock)
                {
                    if (_mainThreadInitialized)
                    {
                        return;
                    }
                    ThreadUtils.ValidateCurrentSynchronizationContext();
                    // A null Current leaves the class uninitialized, so a later call can retry
                    // once the thread has a context.
                    if (SynchronizationContext.Current == null)
                    {
                        Log.Error("SynchronizationContext.Current is null");
                        return;
                    }
                    _mainThread = SynchronizationContext.Current;
                    _mainThreadInitialized = true;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
	}
}
