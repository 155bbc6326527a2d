namespace BelreVo.Platform.Application.ICS.Application.Threading
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Threading;
    using BelreVo.Platform.Application.ICS.Model;
    using System.Diagnostics.Contracts;
    using BelreVo.Platform.Application.ICS.General;

    /// <summary>
    /// Coordination point between WPF dispatcher and background thread, CSVM and the background thread.
    /// </summary>
    /// <remarks>
    /// Coordinator provides potential access to a few different synchronization mechanisms for the Model:
    ///  * BackgroundThreadSynchronizationContext - it is recommended to use this context for any
    ///  code that does not really care what thread is in use, but must ensure that all synchronized
    ///  code operates on the same thread (releasing semantics on sync boundaries on other platforms)
    ///  * BackgroundThreadScheduler - if your code really needs a scheduling mechanism,
    ///  which can be used for scheduling callbacks to be executed on the background (model) thread
    ///  * UISynchronizationContext - used to execute actions on the UI thread
    ///  * UIScheduler - used by the TPL to schedule tasks to execute on the UI thread for rare occassions
    ///  that require such scheduling on the UI thread (databinding related actions etc, which are allowed
    ///  only within the sync context and can be used by the model, much less common case).
    ///  
    /// The recommendation is to use synch contexts unless you are directly working with Tasks and require
    /// schedulers.
    /// 
    /// NOTE: we use WPF Dispatcher as the 3rd thread, but this choice does not require a dependency on WPF infrastructure in the Model
    /// assemblies as the Model can only get access to it via the Coordinator through virtual boundaries.
    /// </remarks>
    public class Coordinator : BelreVo.Platform.Application.ICS.Model.CoordinatorBase, IDisposable
    {
        /// <summary>
        /// Set before the cleanup runs, so cleanup happens at most once across Dispose and the
        /// finalizer.
        /// </summary>
        private bool _IsDisposed;
        private readonly Dispatcher _Dispatcher;
        private readonly ModelScheduler _ModelScheduler;
        private readonly DispatcherScheduler _UIScheduler;
        private readonly DispatcherSynchronizationContext _UISyncContext;

        /// <summary>
        /// Model scheduler (task scheduler).
        /// </summary>
        public override TaskScheduler ModelScheduler { get { return _ModelScheduler; } }

        /// <summary>
        /// UI task scheduler.
        /// </summary>
        public override TaskScheduler UIScheduler { get { return _UIScheduler; } }

        /// <summary>
        /// Synchronization context for background thread.
        /// </summary>
        protected override SynchronizationContext ModelSynchronizationContext { get { return null; } }

        /// <summary>
        /// Synchronization context for UI thread.
        /// </summary>
        protected override SynchronizationContext UISynchronizationContext { get { return _UISyncContext; } }

        /// <summary>
        /// Coordinator ctor.
        /// </summary>
        /// <param name="dispatcher">WPF dispatcher for UI related actions</param>
        public Coordinator(Dispatcher dispatcher, string threadNameSuffix = "")
        {
            // A dispatcher is required; both UI scheduling mechanisms below are built on it.
            Contract.Requires(dispatcher != null);

            this._Dispatcher = dispatcher;
            // Starts a dedicated model thread; the suffix only changes that thread's name.
            this._ModelScheduler = new ModelScheduler(threadNameSuffix);
            this._UIScheduler = new DispatcherScheduler(_Dispatcher);            
            this._UISyncContext = new DispatcherSynchronizationContext(_Dispatcher);
        }

        /// <summary>
        /// Finalizer.
        /// </summary>
        ~Coordinator()
        {
            if (!_IsDisposed)
            {
                _IsDisposed = true;
                Dispose(false);
            }
        }

        /// <summary>
        /// Standard implementation of IDisposable pattern (that allows for _ModelScheduler cleanup)
        /// NOTE: to cleanup other resources override this class.
        /// </summary>
        public void Dispose()
        {
            // A second call does nothing.
            if (!_IsDisposed)
            {
                _IsDisposed = true;
                Dispose(true);
                GC.SuppressFinalize(this);
            }
        }

        /// <summary>
        /// Standard implementation of IDisposable pattern (that allows for _ModelScheduler cleanup)
        /// </summary>
        /// <param name="disposing">indicates if this is actual dispose, or the finalization phase</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Shuts both schedulers down inside Synchronize() so no queued work is running on
                // the model side while they stop.
                using (Synchronize())
                {
                    // The UI scheduler stops first, so no more work is posted to the dispatcher
                    // while the model thread is ending.
                    _UIScheduler.Shutdown();
                    CleanupModelScheduler();
                }
            }
        }

        /// <summary>
        /// If not done already (thanks to synch context + task), cleanup model scheduler.
        /// </summary>
        protected void CleanupModelScheduler()
        {
            // Shutdown comes before Dispose so the scheduler stops taking work before its
            // resources are released.
            _ModelScheduler.Shutdown();
            _ModelScheduler.Dispose();
        }

        /// <summary>
        /// Checks if current thread is a Model thread.
        /// </summary>
        /// <returns>True if the thread is a Model thread</returns>
        public override bool CheckModelAccess()
        {
            // True only on the thread owned by _ModelScheduler.
            return _ModelScheduler.CheckAccess();
        }

        /// <summary>
        /// Checks if current thread is a UI thread.
        /// </summary>
        /// <returns>True if the thread is a UI thread</returns>
        public override bool CheckUIAccess()
        {
            // True only on the thread that owns the WPF dispatcher.
            return _Dispatcher.CheckAccess();
        }
    }
}
