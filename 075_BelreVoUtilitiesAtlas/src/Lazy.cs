using System;
using System.Threading;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Provides support for lazy initialization.
    /// </summary>
    /// <typeparam name="T">Specifies the type of object that is being lazily initialized.</typeparam>
    [Obsolete("Use System.Lazy")]
    public class Lazy<T>
    {
        /// <summary>
        /// Gets the lazily initialized value of the current Lazy instance.
        /// </summary>
        public T Value
        {
            // The following thread-safe lazy initialization implementation uses a double- 
            // checked lock to check whether it needs to take the lock, and then checks 
            // again inside the lock whether it needs to perform the initialization. The 
            // implementation uses a ReaderWriterLockSlim instead of the typical Monitor 
            // class for better performance.
            get
            {
                bool isInitialized = false;
                try
                {
                    _valueLock.EnterReadLock();
                    if (_isInitialized)
                    {
                        isInitialized = true;
                    }
                }
                finally
                {
                    _valueLock.ExitReadLock();
                }

                if(!isInitialized)
                {
                    try
                    {
                        _valueLock.EnterWriteLock();
                        if (!_isInitialized)
                        {
                            _value = _initialize();
                            _isInitialized = true;
                        }
                    }
                    finally
                    {
                        _valueLock.ExitWriteLock();
                    }
                }
                return _value;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Lazy{T}"/> class.
        /// </summary>
        /// <param name="initialize">The <see cref="Func{T}"/> that should be invoked to initialize the value.</param>
        /// <exception cref="System.ArgumentNullException">initialize is null.</exception>
        public Lazy(Func<T> initialize)
        {
            if(initialize == null)
            {
                throw new ArgumentNullException("initialize");
            }
            _initialize = initialize;
        }

        /// <summary>
        /// A delegate to the function that lazily initializes the value.
        /// </summary>
        private Func<T> _initialize;

        /// <summary>
        /// The value of the lazy object.
        /// </summary>
        private T _value;

        /// <summary>
        /// Whether initialize has been called.
        /// </summary>
        private bool _isInitialized = false;

        /// <summary>
        /// Mutex object during initialization.
        /// 
        /// ReaderWriterLockSlim allows for concurrent reads, allow recursion, 
        /// and can be disposed (protecting against deadlocks).
        /// </summary>
        private ReaderWriterLockSlim _valueLock = new ReaderWriterLockSlim();

        public static implicit operator T(Lazy<T> obj)
        {
            return obj.Value;
        }
    }
}
