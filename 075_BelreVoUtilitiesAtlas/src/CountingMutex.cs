using System;
using System.Collections.Generic;
using System.Threading;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// 
    /// This is special object for sharing resources between a nunmber of threads(when acquired) following a normal
    /// mutex mechanism. Once the granter determins no thread is looking for it to be acquired, it removes itself thus
    /// temporarily as artifacts out existance from its Dictionary data structure. Now a new thread looking for the same
    /// mutex as the old one, would again create an instance of mutex and hence keeping the Dictionary to as small a space
    /// as possible.
    /// 
    /// </summary>
    public class CountingMutex
    {
        // the dictionary of all mutexes
        private Dictionary<string, CountingLockObject> _mutexDict;

       // Object to manage lock on the dictionary _mutexDict
        private object LoadingDictLock;

        /// <summary>
        /// Instantiate the object
        /// </summary>
        public CountingMutex()
        {
            _mutexDict = new Dictionary<string, CountingLockObject>();
            LoadingDictLock = new object();
        }

        /// <summary>
        /// Returns the lock object to be used for locking purposees
        /// </summary>
        /// <param name="key">Key Identifying the lock object</param>
        /// <returns></returns>
        public object GetLockObject(string key)
        {
            lock (LoadingDictLock)
            {
                if (!_mutexDict.ContainsKey(key))
                {
                    _mutexDict[key] = new CountingLockObject();
                }
                
                // don't forget !
                _mutexDict[key].Count++;

                return _mutexDict[key].LockingObject;
            }
        }

        public CountingMutexCleaner GetCleaner(string key)
        {
            return new CountingMutexCleaner(key, this);
        }

        /// <summary>
        /// Once a lockable is used, it should be released
        /// </summary>
        /// <param name="key"></param>
        public void ReleaseLockable(string key)
        {
            lock (LoadingDictLock)
            {
                _mutexDict[key].Count--;
                if (_mutexDict[key].Count==0)
                {
                    _mutexDict.Remove(key);
                }
            }

        }


        /// <summary>
        /// Holds the lockable item with its count
        /// </summary>
        private class CountingLockObject
        {
            // Count for releasing mutex
            public int Count;
            public object LockingObject;
            public CountingLockObject()
            {
                Count = 0;
                LockingObject = new Object();
            }

        }

        /// <summary>
        /// Follows the IDispose pattern to make sure the Mutex may not be used after this object is disposed
        /// </summary>
        public class CountingMutexCleaner: IDisposable
        {
            // Key of the LockingObject
            private string _key;

            // Parent of CountingMutex object that new up this instance
            private CountingMutex _countingMutex;

            public CountingMutexCleaner(string key, CountingMutex countingMutex)
            {
                _key = key;
                _countingMutex = countingMutex;
            }

            void IDisposable.Dispose()
            {
                _countingMutex.ReleaseLockable(_key);
            }
        }

    }
}
