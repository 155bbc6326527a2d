using System;
using System.Diagnostics.Contracts;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Coordination object used for asynchronous assignment initialization.
    /// </summary>
    /// <typeparam name="T">The object type being hosted as a lazily initialized, asynchronous variable.</typeparam>
    public class AsynchronousLazy<T>
    {
        private readonly object _lockObject;

        private readonly T _defaultValue;
        private readonly Func<T> _initFunc;

        // Note: We make no quarantees about visibility of function assignment. I.e. if a thread uses a cached assignment state, it might
        // see the old memory location of the lazily initialized object.
        private volatile bool _isInitialized;

        private int _numberOfRetries;
        private Task<T> _initializationTask;

        /// <summary>
        /// Creates a lazily loaded asynchronous assignment.
        /// </summary>
        /// <param name="initFunc">The function used to assign a value. Of note, this function must not both throw an exception and have a side
        ///     effect. The function needs to be idempotent.</param>
        /// <param name="defaultValue">The default value to return upon checking assignment if the assignment task has not been started yet.</param>
        /// <param name="initializeImmediately">Whether or not the assignment should be initialized upon construction.</param>
        /// <param name="numberOfRetries">If the constructed AsynchronousLazy variable enters an exceptional state, how many retries should be allowed.</param>
        public AsynchronousLazy(Func<T> initFunc, T defaultValue, bool initializeImmediately = false, int numberOfRetries = 0)
        {
            Contract.Requires(initFunc != null);

            _lockObject = new object();
            _initFunc = initFunc;

            // The task is created cold. It only runs once StartInitializationAsync starts it, so a
            // lazy instance costs nothing until asked for.
            _initializationTask = new Task<T>(() => InitFuncWrapper(_initFunc));

            _numberOfRetries = numberOfRetries;
            _defaultValue = defaultValue;

            // Starting here means TryGetValue can report true without any caller waiting.
            if (initializeImmediately)
                StartInitializationAsync();
        }

        /// <summary>
        /// Creates a lazily loaded asynchronous assignment.
        /// </summary>
        /// <param name="initFunc">The function used to assign a value. Of note, this function must not both throw an exception and have a side
        ///     effect. The function needs to be idempotent.</param>
        /// <param name="initializeImmediately">Whether or not the assignment should be initialized upon construction.</param>
        public AsynchronousLazy(Func<T> initFunc, bool initializeImmediately) : this(initFunc, default(T), initializeImmediately)
        {
        }

        /// <summary>
        /// Creates a lazily loaded asynchronous assignment.
        /// </summary>
        /// <param name="initFunc">The function used to assign a value. Of note, this function must not both throw an exception and have a side
        ///     effect. The function needs to be idempotent.</param>
        /// <param name="initializeImmediately">Whether or not the assignment should be initialized upon construction.</param>
        /// <param name="numberOfRetries">If the constructed AsynchronousLazy variable enters an exceptional state, how many retries should be allowed.</param>
        public AsynchronousLazy(Func<T> initFunc, bool initializeImmediately, int numberOfRetries) : this(initFunc, default(T), initializeImmediately, numberOfRetries)
        {
        }

        /// <summary>
        /// Creates a lazily loaded assignment.
        /// </summary>
        /// <param name="initFunc">The function used to assign a value. Of note, this function must not both throw an exception and have a side-effect.
        /// The function needs to be idempotent.</param>
        public AsynchronousLazy(Func<T> initFunc) : this(initFunc, default(T))
        {
        }

        /// <summary>
        /// Attempts to get the value assigned to the lazily, asynchronouslly initialized variable.
        /// </summary>
        /// <param name="t">The value retrieved, or the default value if initialization has not yet completed.</param>
        /// <returns>Whether or not the initialization task has completed and a valid value has been assigned to the asynchronous lazy object.</returns>
        public bool TryGetValue(out T t)
        {
            var isInitialized = IsInitialized;
            // Result is only read once the flag is set. The flag is set inside the task before it
            // returns, so Result may briefly block until the task finishes.
            t = isInitialized ? _initializationTask.Result : _defaultValue;
            return isInitialized;
        }

        /// <summary>
        /// Waits for the assignment task to concure (or be cancelled), and returns the assigned object value.
        /// </summary>
        /// <param name="token">Cancellation token to cancel the wait operation.</param>
        /// <returns>The object assigned by the initialization function.</returns>
        public T WaitAndGetValue(CancellationToken token)
        {
            // This holds the lock while waiting, so a concurrent StartInitializationAsync fails
            // TryEnter and returns without doing anything. Because the task is already started
            // here, that is harmless.
            lock (_lockObject)
            {
                StartInitializationAsync();
                // If the task faulted and no retries remain, Wait throws an AggregateException.
                // Cancelling the token only stops this wait, not the initialization.
                _initializationTask.Wait(token);

                return _initializationTask.Result;
            }
        }

        /// <summary>
        /// Waits for the assignment task to concure (or be cancelled), and returns the assigned object value.
        /// </summary>
        /// <returns>The object assigned by the initialization function.</returns>
        public T WaitAndGetValue()
        {
            return WaitAndGetValue(CancellationToken.None);
        }

        /// <summary>
        /// Attempts to start initialiation of the atomic variable asynchronously.
        /// </summary>
        public void StartInitializationAsync()
        {
            // This is non-blocking. If another thread holds the lock, it is either starting the
            // task or waiting on it, so returning is enough.
            var wasSuccessful = Monitor.TryEnter(_lockObject);

            if (wasSuccessful == false)
                return;

            try
            {
                // WaitingToRun, which follows Start, is treated like Running, so a second call in
                // that window returns without touching the retry path.
                if (_initializationTask.Status == TaskStatus.WaitingToRun || _initializationTask.Status == TaskStatus.Running || _initializationTask.Status == TaskStatus.RanToCompletion)
                    return;

                // A faulted or canceled task is replaced only while retries remain. For example,
                // with numberOfRetries 2 the function runs at most three times.
                if (_initializationTask.Status == TaskStatus.Created || TryPreparingTask())
                {
                    _initializationTask.Start(TaskScheduler.Default);
                }
            }
            finally
            {
                Monitor.Exit(_lockObject);
            }
        }

        private T InitFuncWrapper(Func<T> func)
        {
            var value = func();
            // The flag is set only after func returns, so a throwing func leaves IsInitialized
            // false.
            _isInitialized = true;

            return value;
        }

        /// <summary>
        /// Whether or not the lazily initialized asynchronous variable has completed its assignment operation.
        /// </summary>
        public bool IsInitialized { get { return _isInitialized; } }

        /// <summary>
        /// If a state is reached where the initialization task has entered an exceptional state, try to create a new task to run the assignment function.
        /// </summary>
        /// <returns>Whether or not a task was successfully created,</returns>
        private bool TryPreparingTask()
        {
            // Lock entry is re-entrant, because the only caller already holds this lock.
            lock (_lockObject)
            {
                // The counter is decremented before the test, so each call consumes one retry even
                // when it fails. It keeps falling below zero on later calls.
                _numberOfRetries--;
                if (_numberOfRetries < 0)
                    return false;
                
                _initializationTask = new Task<T>(() => InitFuncWrapper(_initFunc));
                return true;
            }
        }
    }

}
