/*
 * Counts distinct full-subscription requests against a process-wide limit and tells registered
 * controllers when to switch between FS and bucketed subscriptions. Creating a wrapper takes a
 * static Monitor lock and Dispose releases it, so the intended order is: construct, call the
 * delegating members, then dispose, all on the same thread. Every public member forwards to one
 * shared FullSubscriptionLimit instance, which has no locking of its own and relies on the caller
 * holding a wrapper. Threshold crossings, found when requests are added or removed or when the
 * limit or default mode changes, make it call every registered action with FS_BUCKETED or
 * BUCKETED_FS.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    internal sealed class FullSubscriptionLimitWrapper : IDisposable
    {
        /// <summary>
        /// Makes Dispose release the lock only once, because a second Monitor.Exit on a lock this
        /// thread no longer holds would throw SynchronizationLockException.
        /// </summary>
        private bool _isDisposed;

        /// <summary>
        /// Blocks until no other thread holds a wrapper. Monitor is reentrant, so one thread can
        /// nest wrappers, but each one must be disposed, on the thread that created it, before
        /// other threads can get in.
        /// </summary>
        public FullSubscriptionLimitWrapper()
        {
            System.Threading.Monitor.Enter(_requests_limit_lock);
        }

        /// <summary>
        /// Static, so one lock is shared by every wrapper instance and serializes all access to the
        /// singleton below.
        /// </summary>
        private static object _requests_limit_lock = new object();

        #region IDisposable Members

            /// <summary>
        /// Description copied from interface: <see cref="IDisposable.Dispose"/>
        /// </summary>
        public void Dispose()
        {
            if (!_isDisposed)
            {
                System.Threading.Monitor.Exit(_requests_limit_lock);
                _isDisposed = true;
            }
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Holds the shared state: distinct requests with their reference counts, the limit, the
        /// default-mode flag, and the controller callbacks to notify when the state crosses the
        /// limit.
        /// </summary>
        private class FullSubscriptionLimit
        {
            public static FullSubscriptionLimit Instance => _instance;
            private static FullSubscriptionLimit _instance = new FullSubscriptionLimit();
            /// <summary>
            /// Up to this many distinct requests can be FS; one more switches controllers to
            /// bucketed.
            /// </summary>
            private int _fs_limit = 30;

            public int FS_Limit
            {
                get
                {
                    return _fs_limit;
                }
                set
                {
                    // Crossings are only reported while FS is the default. For example, with 20
                    // distinct requests, lowering the limit from 30 to 15 sends FS_BUCKETED, and
                    // raising it from 15 to 25 sends BUCKETED_FS. A change that stays on one side
                    // of the count sends nothing.
                    if (UpdateFSByDefault)
                    {
                        int numSubscriptions = _subscriptions.Count;
                        if (_fs_limit > numSubscriptions && value <= numSubscriptions)
                        {
                            //Convert to bucketed subs
                            foreach (var fdf in _switchBetweenFsRegularActions)
                            {
                                fdf.Value(ConvertBetweenFSAndBucketed.FS_BUCKETED);
                            }
                        }
                        else if (_fs_limit <= numSubscriptions && value > numSubscriptions)
                        {
                            //Convert to FS
                            foreach (var fdf in _switchBetweenFsRegularActions)
                            {
                                fdf.Value(ConvertBetweenFSAndBucketed.BUCKETED_FS);
                            }
                        }
                    }

                    // Stored after the callbacks run, and still stored with no callbacks when
                    // UpdateFSByDefault is false.
                    _fs_limit = value;
                }
            }

            /// <summary>
            /// One callback per controller. Dictionary.Add throws on a duplicate controller, and
            /// because callbacks run while this dictionary is being enumerated, a callback must not
            /// register or remove controllers.
            /// </summary>
            private readonly Dictionary<IFullSubscriptionLimitController, Action<ConvertBetweenFSAndBucketed>> _switchBetweenFsRegularActions = new Dictionary<IFullSubscriptionLimitController, Action<ConvertBetweenFSAndBucketed>>();

            /// <summary>
            /// Maps each request to how many times it was added; Count, the number of distinct
            /// requests, is what gets compared with the limit.
            /// </summary>
            private readonly Dictionary<FdfRequest, int> _subscriptions = new Dictionary<FdfRequest, int>();

            private bool _updateFSByDefault;
            public bool UpdateFSByDefault
                {
                    get { return _updateFSByDefault; }
                    set
                    {
                        // Returns early so that setting the same value again does not repeat the
                        // callbacks.
                        if (_updateFSByDefault == value) return;
                        
                        _updateFSByDefault = value;
                        // Either way, the callbacks fire only while the distinct count is within
                        // the limit; above it, controllers were already switched to bucketed when
                        // the count passed the limit.
                        if (!_updateFSByDefault)
                        {
                            //If turning off FS by default and we are at FS limit, go to bucketed subs
                            if (_subscriptions.Count <= FS_Limit)
                            {
                                //Convert to bucketed subs
                                foreach (var fdf in _switchBetweenFsRegularActions)
                                {
                                    fdf.Value(ConvertBetweenFSAndBucketed.FS_BUCKETED);
                                }
                            }
                        }
                        else if (_subscriptions.Count <= FS_Limit)
                        {
                            //If turning FS by default and we dont' need at FS limit go to FS

                            foreach (var fdf in _switchBetweenFsRegularActions)
                            {
                                fdf.Value(ConvertBetweenFSAndBucketed.BUCKETED_FS);
                            }
                            
                        }
                    }
                }

            public void AddFdfWrapperInstance(IFullSubscriptionLimitController fetcher, Action<ConvertBetweenFSAndBucketed> func)
            {
                _switchBetweenFsRegularActions.Add(fetcher, func);
            }

            public void RemoveFdfWrapperInstance(IFullSubscriptionLimitController fetcher)
            {
                _switchBetweenFsRegularActions.Remove(fetcher);
            }

            /// <summary>
            /// Returns true only when FS is the default and the distinct count, including this
            /// request, is within the limit.
            /// </summary>
            public bool AddFdfRequestFullSub(FdfRequest fdfRequest)
            {
                if (_subscriptions.ContainsKey(fdfRequest))
                {
                    // A repeat request only increases its count and never changes the distinct
                    // count or triggers callbacks.
                    _subscriptions[fdfRequest]++;
                }
                else
                {
                    _subscriptions[fdfRequest] = 1;
                    // Fires exactly once, on the request that takes the count past the limit, for
                    // example the 31st distinct request when the limit is 30. This happens whether
                    // or not UpdateFSByDefault is set.
                    if (_subscriptions.Count == FS_Limit + 1)
                    {
                        //Convert to bucketed subs
                        foreach (var fdf in _switchBetweenFsRegularActions)
                        {
                            fdf.Value(ConvertBetweenFSAndBucketed.FS_BUCKETED);
                        }
                    }
                }

                return UpdateFSByDefault && !(_subscriptions.Count > FS_Limit);
            }

            public void RemoveFdfRequest(FdfRequest fdfRequest, int numInstances)
            {
                // The request must already be present, or the dictionary indexer throws
                // KeyNotFoundException; removing more instances than were added also drops the
                // entry.
                _subscriptions[fdfRequest] -= numInstances;
                if (_subscriptions[fdfRequest] <= 0)
                {
                    //Unsubscribed
                    _subscriptions.Remove(fdfRequest);
                    // Fires when a removal brings the count back down to the limit, for example
                    // from 31 to 30.
                    if (_subscriptions.Count == FS_Limit)
                    {
                        //Convert to FS
                        foreach (var fdf in _switchBetweenFsRegularActions)
                        {
                            fdf.Value(ConvertBetweenFSAndBucketed.BUCKETED_FS);
                        }
                    }
                }
            }
        }
        #endregion

        #region Conversion Between Bucketed Subs and FS Subs

        /// <summary>
        /// Write-only pass-throughs to the singleton; they take no lock themselves, so call them
        /// only while holding a wrapper.
        /// </summary>
        public int FS_Limit
        {
            set
            {
                FullSubscriptionLimit.Instance.FS_Limit = value;
            }
        }

        public bool UpdateFSByDefault
        {
            set
            {
                FullSubscriptionLimit.Instance.UpdateFSByDefault = value;
            }
        }

        public void AddFdfWrapperInstance(IFullSubscriptionLimitController fetcher, Action<ConvertBetweenFSAndBucketed> func)
        {
            FullSubscriptionLimit.Instance.AddFdfWrapperInstance(fetcher, func);
        }

        public void RemoveFdfWrapperInstance(IFullSubscriptionLimitController fetcher)
        {
            FullSubscriptionLimit.Instance.RemoveFdfWrapperInstance(fetcher);
        }

        public bool AddFDFRequestFullSub(FdfRequest fdfRequest)
        {
            return FullSubscriptionLimit.Instance.AddFdfRequestFullSub(fdfRequest);
        }

        public void RemoveFDFRequest(FdfRequest fdfRequest, int numInstances)
        {
            FullSubscriptionLimit.Instance.RemoveFdfRequest(fdfRequest, numInstances);
        }
        #endregion
    }
}
