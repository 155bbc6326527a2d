namespace BelreVo.Platform.Application.ICS.Application.Threading
{
#region imports
    using System;
    using System.Diagnostics.Contracts;
    using System.Threading;
    using System.Windows.Threading;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.WelleDor;
#endregion

    /// <summary>
    /// Represents a thread that has a ALVATEC Chart instance and a WPF Dispatcher for operations running on it as an STA thread.
    /// </summary>
    internal sealed class AlvatecChartDispatcherThread : IDisposable
    {
        /// <summary>
        /// Synchronization object used while the thread initializes.
        /// </summary>
        private readonly object _initSyncObject;

        /// <summary>
        /// Gets or sets a value indicating whether this instance has been disposed.
        /// </summary>
        private bool IsDisposed { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the thread has been initialized.
        /// </summary>
        private bool IsInitialized { get; set; }

        /// <summary>
        /// Gets or sets the thread running the dispatcher.
        /// </summary>
        private Thread DispatcherThread { get; set; }

        /// <summary>
        /// Gets or sets the chart wrapper created on the dispatcher thread.
        /// </summary>
        private ChartWrapper ChartWrapper { get; set; }

        /// <summary>
        /// Gets the dispatcher of the dispatcher thread.
        /// </summary>
        public Dispatcher Dispatcher { get; private set; }

        /// <summary>
        /// Constructs a new <see cref="AlvatecChartDispatcherThread"/> instance.
        /// </summary>
        /// <param name="threadNameSuffix">A suffix to add to this thread's name.</param>
        public AlvatecChartDispatcherThread(string threadNameSuffix = "")
        {
            Contract.Requires(threadNameSuffix != null);
            this._initSyncObject = new object();

            /*
             *  Create the ALVATECChart on the thread context
             */
            string threadName = "ICS ALVATECChart Dispatcher";
            // An empty suffix keeps the base name. The suffix "A" gives "ICS ALVATECChart
            // Dispatcher: A".
            if (string.Empty != threadNameSuffix)
            {
                threadName = string.Format("{0}: {1}", threadName, threadNameSuffix);
            }

            this.DispatcherThread = new Thread(() =>
                {
                    // Wait until the thread is initialized
                    lock (this._initSyncObject)
                    {
                        // The chart, its wrapper and the dispatcher are created on the new thread,
                        // so they belong to it. They are created under the lock, so the
                        // constructor can only read them after the Pulse below.
                        var chartInstance = new WelleDorUnicode();
                        this.ChartWrapper = new ChartWrapper(chartInstance);
                        this.Dispatcher = Dispatcher.CurrentDispatcher;
                        // On shutdown the wrapper is disposed on this thread, before
                        // Dispatcher.Run returns.
                        this.Dispatcher.ShutdownStarted += (sender, args) =>
                        {
                            ChartWrapper.Dispose();
                        };
                        this.IsInitialized = true;
                        Monitor.Pulse(_initSyncObject);
                    }

                    // The lock is released before Run, which blocks until shutdown. Otherwise the
                    // waiting constructor could never wake.
                    Dispatcher.Run();
                })
            { Name = threadName };
            // The apartment state can only be set before Start.
            this.DispatcherThread.SetApartmentState(ApartmentState.STA);
            this.DispatcherThread.Start();

            // Wait on sync object until thread is initialized
            lock (_initSyncObject)
            {
                // The flag is checked before waiting. If the thread pulsed before this lock was
                // taken, Wait alone would block forever.
                if (!IsInitialized)
                {
                    Monitor.Wait(this._initSyncObject);
                }

                if (!IsInitialized)
                {
                    throw new InvalidOperationException("Race condition in constructor, object improperly initialized");
                }
            }
        }
        /// <summary>
        /// Invokes the given function on the dispatcher of the dispatcher thread.
        /// </summary>
        internal void InvokeInitialize(Action<IChartWrapper> initFunc)
        {
            Contract.Requires(initFunc != null);
            Dispatcher.FromThread(this.DispatcherThread).Invoke(initFunc, this.ChartWrapper);
        }

        /// <summary>
        /// Invokes the given function on the dispatcher thread.
        /// </summary>
        public void Invoke(Action<IChartWrapper> func)
        {
            if (func == null)
            {
                throw new ArgumentNullException("func");
            }

            // This blocks until func has returned on the dispatcher thread.
            this.Dispatcher.Invoke(func, this.ChartWrapper);
        }

        /// <summary>
        /// Invokes the given function on the dispatcher thread.
        /// </summary>
        public T Invoke<T>(Func<IChartWrapper, T> func)
        {
            if (func == null)
            {
                throw new ArgumentNullException("func");
            }

            return (T)this.Dispatcher.Invoke(func, this.ChartWrapper);
        }

        #region IDisposable Members

        #region IDisposable destructors

        ~AlvatecChartDispatcherThread()
        {
            this.Dispose();
        }

        /// <summary>
        /// Disposes this instance, stop and join the thread invocation beforehand
        /// </summary>
        public void Dispose()
        {
            if (this.IsDisposed)
            {
                return;
            }
            
            // Stop the dispatcher and allow it to run through all events
            var dispatcher = this.Dispatcher;
            dispatcher?.InvokeShutdown();
            // Join returns once Dispatcher.Run has ended, which happens after ShutdownStarted has
            // disposed the wrapper. This must not be called on the dispatcher thread itself, since
            // Join would then wait on its own thread.
            this.DispatcherThread.Join();

            this.IsDisposed = true;

            // Suppress finalize since we're done here.
            GC.SuppressFinalize(this);
        }
        #endregion

        #endregion
    }
}
