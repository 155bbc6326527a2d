/*
 * Simulates a real-time data feed. Request stores a ticker under a new tag, and a background
 * thread wakes once per pump interval, takes a snapshot of the active feeds and raises OnMessage
 * for each of them. Depending on TickMode, the messages are either built from default field values
 * or taken from a loaded tick list, and nothing is raised while disconnected. FlushMessages
 * returns a task that the pump thread completes with the last pumped message once the tick list
 * has been used up. Dispose stops the thread and completes any pending flush. The pump thread
 * takes _flushLock before _tickIndexLock.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.Model.MockRealTime;
using BelreVo.Interop.EvdaRex;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using RTMessage = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime.SerializableRTMessage;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model {
    public sealed class MockFdfClassWrapper : IFdfWrapper {
        /// <summary>
        /// Pairs a subscription tag with the ticker it was requested for, so raised messages can be
        /// routed by tag.
        /// </summary>
        private struct ActiveFeed {
            private readonly int _tag;
            public int Tag { get { return _tag; } }

            private readonly string _ticker;
            public string Ticker { get { return _ticker; } }

            public ActiveFeed(int tag, string ticker) {
                Contract.Requires(null != ticker);
                _tag = tag;
                _ticker = ticker;
            }
        }

        /// <summary>
        /// Active subscriptions keyed by tag; concurrent because Request and Cancel run on callers'
        /// threads while the pump thread enumerates it.
        /// </summary>
        private readonly ConcurrentDictionary<int, ActiveFeed> _activeFeeds = new ConcurrentDictionary<int, ActiveFeed>();
        private FidsInfoServiceWrapper _fieldInfo;

        /// <summary>
        /// Incremented once per tick-list message raised and compared with _tickList.Count to
        /// decide whether the list is used up; guarded by _tickIndexLock together with _tickList.
        /// </summary>
        private volatile int _lastTickIndexFromFile;
        private SerializableRealTimeMessageCollection _tickList = new SerializableRealTimeMessageCollection(new RTMessage[0]);

        private bool _isConnected;
        private readonly Thread _pumpThread;
        /// <summary>
        /// Read on every loop pass, so a new PumpFrequency takes effect after the current sleep
        /// ends.
        /// </summary>
        private TimeSpan _pumpFrequency = TimeSpan.FromMilliseconds(2000);
        private readonly object _tickIndexLock = new object();
        public double PumpFrequency {
            get => _pumpFrequency.TotalMilliseconds;
            set => _pumpFrequency = TimeSpan.FromMilliseconds(value);
        }

        public MockTickMode TickMode {
            get { return _tickMode; }
            set { _tickMode = value; }
        }
        private MockTickMode _tickMode;

        /// <summary>
        /// Set by Dispose and checked at the top of each loop pass, so the thread exits after at
        /// most one more sleep and pump.
        /// </summary>
        private bool _timeToDie;
        /// <summary>
        /// Incremented before use by GetTag, so the first tag handed out is 1.
        /// </summary>
        private int _currentTagCount;
        private IRT_Message _lastPumpedRealTimeMessage;
        /// <summary>
        /// The pending flush shared by all FlushMessages callers; null when no flush is waiting.
        /// </summary>
        private TaskCompletionSource<IRT_Message> _flushTask;
        private readonly object _flushLock = new object();
        private bool _isDisposed;

        public MockFdfClassWrapper(string configFileLocation) {
            _fieldInfo = new FidsInfoServiceWrapper(configFileLocation);
            _pumpThread = new Thread(() => {
                while (!_timeToDie) {
                    // A fresh snapshot each pass lets Request and Cancel change _activeFeeds while
                    // this pass raises messages.
                    var feeds = new List<ActiveFeed>();
                    // Sleeping before pumping means the first messages arrive one interval after
                    // construction or connection.
                    Thread.Sleep(_pumpFrequency);
                    feeds.AddRange(_activeFeeds.Select(feed => feed.Value));
                    var lastPumpedMessage = OnRTPump(feeds);
                    lock (_flushLock) {
                        // A null result (disconnected or no feeds) keeps the previous message, so
                        // a flush reports the last message ever pumped.
                        if (null != lastPumpedMessage) {
                            _lastPumpedRealTimeMessage = lastPumpedMessage;
                        }
                        if (null != _flushTask) {
                            lock (_tickIndexLock) {
                                // The flush completes only with at least one feed and the index at
                                // or past the list end; for example, once three messages have been
                                // raised for a list whose Count is 3, the index is 3, and it is
                                // reset to 0 so the list is read again from the start.
                                if (feeds.Count > 0 && _lastTickIndexFromFile >= _tickList.Count) {
                                    _flushTask.TrySetResult(_lastPumpedRealTimeMessage);
                                    _flushTask = null;
                                    _lastTickIndexFromFile = 0;
                                }
                            }
                        }
                    }
                }
            }) { Name = "ICS Mock FDF Fetcher" };
            _pumpThread.Start();
        }

        /// <summary>
        /// Returns null when disconnected or without feeds; otherwise returns the last message
        /// raised in this pass.
        /// </summary>
        private IRT_Message OnRTPump(IList<ActiveFeed> feeds) {
            Contract.Requires(null != feeds);
            if (!_isConnected || feeds.Count < 1) {
                return null;
            }

            IRT_Message lastPumpedRealTimeMessage = null;

            lock (_tickIndexLock) {
                switch (_tickMode) {
                    // Each pass builds one new MockRTMessage per feed from its ticker and the
                    // field info; the tick-list index is not touched.
                    case MockTickMode.DefaultValues:
                        feeds.ForEach(feed => {
                            lastPumpedRealTimeMessage = new MockRTMessage(feed.Ticker, _fieldInfo);
                            RaiseTickMessage(feed, lastPumpedRealTimeMessage);
                        });
                        return lastPumpedRealTimeMessage;
                    default:
                        // Only the repeating mode rewinds by itself. Other list modes stop raising
                        // once used up, until SetTickList, a flush completion or a Request in the
                        // rewind-on-subscribe mode resets the index.
                        if (_tickMode == MockTickMode.RepeatingTickList && _lastTickIndexFromFile >= _tickList.Count) {
                            _lastTickIndexFromFile = 0;
                        }

                        if (_lastTickIndexFromFile < _tickList.Count) {
                            // Every feed gets all the messages stored for its ticker in one pass.
                            // Two feeds on the same ticker with two messages raise four and
                            // advance the index by 4.
                            foreach (var feed in feeds) {
                                var ticker = feed.Ticker;
                                List<RTMessage> tickMessages;
                                if (_tickList.TryGetValue(ticker, out tickMessages)) {
                                    tickMessages.ForEach(tickMessage => {
                                        lastPumpedRealTimeMessage = tickMessage;
                                        RaiseTickMessage(feed, tickMessage);
                                        _lastTickIndexFromFile++;
                                    });
                                }
                            }
                        }
                        break;
                }
            }

            return lastPumpedRealTimeMessage;
        }

        public IEnumerable<RTMessage> GetTickList() {
            lock (_tickIndexLock) {
                // Returns a copy made under the lock, so the caller never sees a half-swapped
                // list.
                return _tickList.ToList();
            }
        }

        public void SetTickList(IEnumerable<RTMessage> ticks) {
            var tickList = new SerializableRealTimeMessageCollection(ticks);
            SetTickList(tickList);
        }

        /// <summary>
        /// Swapping the list and resetting the index under one lock makes the next pump start at
        /// the new list's beginning.
        /// </summary>
        public void SetTickList(SerializableRealTimeMessageCollection ticks) {
            Contract.Requires(ticks != null);
            lock (_tickIndexLock) {
                _lastTickIndexFromFile = 0;
                _tickList = ticks;
            }
        }

        public int SubscriptionNumber {
            get { return _activeFeeds.Count; }
        }

        public int GetRequestCountForIdentifier(string id) {
            Contract.Requires(id != null);
            // Counts subscriptions whose ticker is exactly equal to id.
            return _activeFeeds.Count(kvp => kvp.Value.Ticker == id);
        }

        private void RaiseTickMessage(ActiveFeed forFeed, IRT_Message args) {
            // With no subscribers the message is dropped.
            OnMessage?.Invoke(forFeed.Tag, args);
        }

        /// <summary>
        /// Only sets the flag; messages start on the next pump pass.
        /// </summary>
        public bool Connect(bool asyncConnect = false) {
            _isConnected = true;
            return true;
        }

        public bool Disconnect(bool keepRegistration = false) {
            _isConnected = false;
            return true;
        }

        public bool IsConnected() {
            return _isConnected;
        }

        public bool WorkstationConnection() {
            _isConnected = true;
            return true;
        }

        /// <summary>
        /// Returns true only if the tag was still active.
        /// </summary>
        public bool Cancel(int tag) {
            ActiveFeed feed;
            return _activeFeeds.TryRemove(tag, out feed);
        }

        public int Request(string key, bool snapshotOnly, string options, out bool isPending) {
            isPending = true;
            var tag = GetTag();

            var feed = new ActiveFeed(tag, key);
            // The pump thread picks the new feed up on its next pass.
            _activeFeeds[tag] = feed;

            // In this mode every new subscription rewinds the tick list so the subscriber sees it
            // from the start.
            if (_tickMode == MockTickMode.RepeatingTickListWhenNewSubscriptionMade) {
                lock (_tickIndexLock) {
                    _lastTickIndexFromFile = 0;
                }
            }

            return tag;
        }

        public string GetFieldName(FIDS fid) {
            return _fieldInfo.GetFieldName(fid);
        }

        public FieldType GetFieldType(FIDS fid) {
            return _fieldInfo.GetFieldType(fid);
        }

        public bool LoadFieldMap() {
            return true;
        }

        private int GetTag() {
            Contract.Ensures(Contract.Result<int>() >= 0);
            // Interlocked keeps tags distinct across concurrent Request calls.
            var tag = Interlocked.Increment(ref _currentTagCount);
            return tag;
        }

        public event OnMessageEventHandler OnMessage;

        public Task<IRT_Message> FlushMessages() {
            // Returns an already-finished task with null when disposing or nothing is subscribed,
            // since no pump would complete it.
            if (_timeToDie || !_activeFeeds.Any()) {
                return Tasks.FromResult<IRT_Message>(null);
            }

            Task<IRT_Message> flusher = null;
            lock (_flushLock) {
                // Concurrent callers share one completion source, so they all finish on the same
                // pump pass.
                if (null == _flushTask) {
                    _flushTask = new TaskCompletionSource<IRT_Message>();
                }
                flusher = _flushTask.Task;
            }
            return flusher;
        }

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing) {
            if (_isDisposed) {
                return;
            }

            // Disconnect only runs on an explicit Dispose, not on the false path.
            if (disposing) {
                Disconnect();
            }

            _timeToDie = true;
            if (_pumpThread.ThreadState != ThreadState.Unstarted) {
                // Waits for the loop to notice _timeToDie, which can take up to one interval plus
                // one pump.
                _pumpThread.Join();
            }

            lock (_flushLock) {
                // Completes any waiting flush so its callers are not left waiting after the thread
                // has stopped.
                if (null != _flushTask) {
                    _flushTask.TrySetResult(_lastPumpedRealTimeMessage);
                    _flushTask = null;
                }
            }

            _isDisposed = true;
        }
    }
}
