/*
 * Bridges COM connection-point events from a browser object to .NET delegates, with one add and
 * remove pair for each event of the source interface. The constructor keeps only a weak reference
 * to the object's IConnectionPointContainer. The first add runs Init, which asks that container
 * for the connection point and creates the list of sink helpers. Each add advises a new
 * _DBrowserEvents_SinkHelper holding one delegate and keeps its cookie. Each remove finds the
 * first helper whose field for that event equals the handler, unadvises it, and releases the
 * connection point once the shared list is emptied. All adds and removes lock on the provider
 * instance and share the same list and connection point.
 */
namespace BelreVo.Interop.Browser {
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    
    
    internal sealed partial class _DBrowserEvents_EventProvider : _DBrowserEvents_Event, System.IDisposable {
        
        /// <summary>
        /// Weak, so this provider does not by itself keep the COM container alive. Init reads
        /// Target each time it runs. If the container was collected before the first add, or before
        /// an add that follows a release, Target is null there and the FindConnectionPoint call
        /// throws NullReferenceException.
        /// </summary>
        private System.WeakReference m_wkConnectionPointContainer;
        
        /// <summary>
        /// Holds one entry per successful add, across every event of the interface. Each entry is a
        /// _DBrowserEvents_SinkHelper with its cookie and the delegate its add stored. The list is
        /// null until Init runs and is set back to null when the last entry is removed, which is
        /// why removes test it for null before touching the connection point.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// The lazily obtained connection point; null means it was never initialised or has been
        /// released. Every add checks it. Every remove that empties the list releases it and nulls
        /// it together with the list, so the two fields change as a pair under the lock.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        
        // Creates a new connection point. If an error occurs, this method 
        // will just let the exception go unhandled 
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tmp = null;
            // The GUID identifies the outgoing interface whose connection point is requested. It
            // is passed by ref because FindConnectionPoint takes the interface id that way.
            System.Guid g = new System.Guid(new byte[] {
                        128,
                        60,
                        95,
                        40,
                        67,
                        51,
                        139,
                        75,
                        182,
                        86,
                        20,
                        43,
                        42,
                        76,
                        128,
                        238});
            ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref g, out tmp);
            // Assigned only after FindConnectionPoint returns. If the lookup throws,
            // m_ConnectionPoint stays null and the next add tries Init again.
            m_ConnectionPoint = ((System.Runtime.InteropServices.ComTypes.IConnectionPoint)(tmp));
            // m_ConnectionPoint is null only before the first Init or after a remove that nulled
            // both fields, so in those cases the list replaced here is already null and no advised
            // helper is dropped.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// Subscribes handler by advising a new sink helper on the connection point, calling Init
        /// first if none is held. Each call advises separately. Adding the same handler twice
        /// therefore creates two helpers, two cookies and two list entries, and the COM source
        /// calls both.
        /// </summary>
        public void add_AddressChanged(_DBrowserEvents_AddressChangedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                // Covers both the first add ever and the first add after a remove emptied the list
                // and released the connection point.
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                // A new helper per subscription. Only its AddressChanged field is assigned here,
                // and remove_AddressChanged finds it by that field.
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Advise hands the helper to the COM source as its event sink and returns the
                // cookie that identifies this connection. If it throws, nothing has been stored
                // yet, so the helper is simply dropped.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                // The cookie is kept on the helper because the matching remove needs it for
                // Unadvise.
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AddressChangedDelegate = handler;
                // Added only after Advise succeeded, so every list entry has a cookie to unadvise.
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Unsubscribes one occurrence of handler. It finds the first helper whose AddressChanged
        /// delegate equals the handler, removes it from the list and unadvises its cookie. Nothing
        /// changes when the list is null or no helper matches.
        /// </summary>
        public void remove_AddressChanged(_DBrowserEvents_AddressChangedEventHandler handler) {
            lock (this) {
                // The list is null before any add and after the last helper was removed; in either
                // case there is nothing to unadvise.
                if ((m_aEventSinkHelpers != null)) {
                    // This is the count before any removal. The loop breaks right after removing,
                    // so the stale bound never drives an index past the shortened list.
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        // Delegate equality compares target and method, so a separately created
                        // delegate for the same instance method matches. The null test skips
                        // helpers advised for other events. It also means a handler added as null
                        // can never be matched here.
                        if (((sinkHelper.m_AddressChangedDelegate != null) 
                                    && sinkHelper.m_AddressChangedDelegate.Equals(handler))) {
                            // The entry is removed from the list before Unadvise runs. If Unadvise
                            // throws, the entry is already gone, while the connection point and
                            // list keep their values.
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count was taken before RemoveAt, so 1 means the list is now empty.
                            // Example: one AddressChanged and one Browse handler give count 2.
                            // Removing AddressChanged keeps the connection point; removing Browse
                            // afterwards sees count 1 and releases it.
                            if ((count == 1)) {
                                // Releases the runtime callable wrapper for the connection point,
                                // dropping its COM reference. The next add runs Init and fetches
                                // the connection point again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Stops at the first match, so a handler added twice needs two
                            // removes.
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Same subscription steps as add_AddressChanged, but the handler goes into the helper's
        /// Browse field. The list and connection point are shared with every other event, so a
        /// Browse handler keeps the connection point alive for all of them.
        /// </summary>
        public void add_Browse(_DBrowserEvents_BrowseEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                // Init runs at most once per lifetime of the connection point, because the lock is
                // held while it runs and the field is set before the lock is released.
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The COM source calls the helper through this connection until its cookie is
                // passed to Unadvise.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_BrowseDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes the first helper whose Browse field equals handler. A remove with no earlier
        /// matching add leaves everything unchanged.
        /// </summary>
        public void remove_Browse(_DBrowserEvents_BrowseEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        // Helpers created by other add methods are not given a Browse delegate, so
                        // they are passed over even when the same method is wired to several
                        // events.
                        if (((sinkHelper.m_BrowseDelegate != null) 
                                    && sinkHelper.m_BrowseDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Only the remove that empties the whole shared list releases the
                            // connection point, whichever event that last handler belonged to.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Subscribes handler to ContextMenu with its own helper and cookie. Every add and remove
        /// locks the provider instance, so list changes made for different events never interleave.
        /// </summary>
        public void add_ContextMenu(_DBrowserEvents_ContextMenuEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The helper is passed as a plain object. COM interop exposes it to the source,
                // which calls back into it when events are raised.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ContextMenuDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Looks only at the ContextMenu field. A handler added through add_ContextMenuEx uses a
        /// different field, so this search does not affect it.
        /// </summary>
        public void remove_ContextMenu(_DBrowserEvents_ContextMenuEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_ContextMenuDelegate != null) 
                                    && sinkHelper.m_ContextMenuDelegate.Equals(handler))) {
                            // Index i is valid for this RemoveAt because nothing has been removed
                            // earlier in the loop.
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                // After this the provider holds no connection point. The list is
                                // nulled next, so both fields return to their pre-Init state.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a FocusGained subscription. The handler is not checked for null, so a null handler
        /// is still advised and stored.
        /// </summary>
        public void add_FocusGained(_DBrowserEvents_FocusGainedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                // If Init threw on an earlier call, m_ConnectionPoint is still null and Init is
                // tried again here.
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_FocusGainedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one FocusGained subscription. Example: with three FocusGained helpers A, B, A,
        /// removing A takes index 0 only, leaving B and the second A advised.
        /// </summary>
        public void remove_FocusGained(_DBrowserEvents_FocusGainedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    // Captured once. With three helpers this is 3, so the release below is skipped
                    // and the other two stay advised.
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_FocusGainedDelegate != null) 
                                    && sinkHelper.m_FocusGainedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: a single helper gives count 1, so after its Unadvise the
                            // connection point is released and both fields become null.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Subscribes to FunctionCalled. The helper is created, advised and only then recorded, so
        /// a failed Advise leaves the list as it was.
        /// </summary>
        public void add_FunctionCalled(_DBrowserEvents_FunctionCalledEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Each Advise returns its own cookie from the connection point, stored on the
                // helper it belongs to.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_FunctionCalledDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes the first FunctionCalled helper equal to handler and unadvises its cookie. When
        /// the list is null, as after the last removal, the call returns at once.
        /// </summary>
        public void remove_FunctionCalled(_DBrowserEvents_FunctionCalledEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        // A multicast handler matches only a stored delegate with the same
                        // invocation list. Removing just one part of a combined delegate therefore
                        // finds nothing.
                        if (((sinkHelper.m_FunctionCalledDelegate != null) 
                                    && sinkHelper.m_FunctionCalledDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // The release happens after Unadvise, so the connection point is still
                            // valid when the cookie is revoked.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Subscribes to PromiseFunctionCalled by the same path as the other adds: lazy Init, one
        /// new helper, Advise, then cookie and delegate stored and the helper appended.
        /// </summary>
        public void add_PromiseFunctionCalled(_DBrowserEvents_PromiseFunctionCalledEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_PromiseFunctionCalledDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Unsubscribes one PromiseFunctionCalled handler. FunctionCalled helpers are not matched
        /// because the check reads only the PromiseFunctionCalled field.
        /// </summary>
        public void remove_PromiseFunctionCalled(_DBrowserEvents_PromiseFunctionCalledEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_PromiseFunctionCalledDelegate != null) 
                                    && sinkHelper.m_PromiseFunctionCalledDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: subscriptions for FunctionCalled and PromiseFunctionCalled
                            // give a list of 2. This remove sees count 2 and keeps the connection
                            // point for the FunctionCalled one.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a LoadEnded handler under the provider lock, so Init and the list append happen as
        /// one step relative to other adds and removes.
        /// </summary>
        public void add_LoadEnded(_DBrowserEvents_LoadEndedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The out cookie starts at 0 and is overwritten by Advise; it is stored only on
                // the success path.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_LoadEndedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one LoadEnded handler. The break after the match means at most one helper is
        /// removed per call.
        /// </summary>
        public void remove_LoadEnded(_DBrowserEvents_LoadEndedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_LoadEndedDelegate != null) 
                                    && sinkHelper.m_LoadEndedDelegate.Equals(handler))) {
                            // Order matters here: the helper leaves the list first, then its
                            // cookie is revoked, then the connection point may be released.
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                // Nulling the field makes the next add call Init instead of using
                                // a released wrapper.
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a LoadFailed handler with its own connection. Handlers for LoadStarted and
        /// LoadEnded are separate helpers on the same connection point.
        /// </summary>
        public void add_LoadFailed(_DBrowserEvents_LoadFailedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // If Init threw, execution never reaches this Advise, and the exception leaves the
                // lock with no field changed by this call.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_LoadFailedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one LoadFailed handler. The search is linear over the helpers of every event, so
        /// its cost grows with the total number of subscriptions.
        /// </summary>
        public void remove_LoadFailed(_DBrowserEvents_LoadFailedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_LoadFailedDelegate != null) 
                                    && sinkHelper.m_LoadFailedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // With count 1 the list held only this LoadFailed helper. After the
                            // release no helper of any event remains connected.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a LoadStarted handler. Helpers are appended in subscription order, which is the
        /// order removes search them.
        /// </summary>
        public void add_LoadStarted(_DBrowserEvents_LoadStartedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_LoadStartedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes the earliest-added LoadStarted helper equal to handler.
        /// </summary>
        public void remove_LoadStarted(_DBrowserEvents_LoadStartedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_LoadStartedDelegate != null) 
                                    && sinkHelper.m_LoadStartedDelegate.Equals(handler))) {
                            // RemoveAt shifts later entries down by one. No further indexing
                            // happens after it because the loop breaks.
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                // Clearing both fields restores the state the constructor leaves.
                                // Only the weak container reference is kept, for the next Init.
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a TitleChanged handler. Init runs inside the lock, so a second thread adding at the
        /// same time waits and then finds m_ConnectionPoint already set.
        /// </summary>
        public void add_TitleChanged(_DBrowserEvents_TitleChangedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only this field is assigned here, and remove_TitleChanged finds the helper by
                // it.
                sinkHelper.m_TitleChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one TitleChanged handler. Init sets the connection point before the list, and
        /// both are cleared together, so whenever the list is non-null Unadvise has a connection
        /// point to call.
        /// </summary>
        public void remove_TitleChanged(_DBrowserEvents_TitleChangedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_TitleChangedDelegate != null) 
                                    && sinkHelper.m_TitleChangedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // The cookie was stored by add_TitleChanged for this helper, so only
                            // this helper's connection is revoked.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a ContextMenuEx handler. It is stored in its own field, separate from the
        /// ContextMenu field, so the two events are subscribed and unsubscribed independently.
        /// </summary>
        public void add_ContextMenuEx(_DBrowserEvents_ContextMenuExEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ContextMenuExDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one ContextMenuEx handler. ContextMenu helpers are skipped because their add
        /// does not set the ContextMenuEx field.
        /// </summary>
        public void remove_ContextMenuEx(_DBrowserEvents_ContextMenuExEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_ContextMenuExDelegate != null) 
                                    && sinkHelper.m_ContextMenuExDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: after two ContextMenuEx adds, the first remove sees count 2
                            // and keeps the connection point. The second sees count 1 and releases
                            // it.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a JavaScriptConsoleMessage handler. Each add creates a fresh helper, so the same
        /// handler can be advised several times and is called once per advised helper.
        /// </summary>
        public void add_JavaScriptConsoleMessage(_DBrowserEvents_JavaScriptConsoleMessageEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Advise registers the helper with the connection point that Init fetched for the
                // interface GUID.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_JavaScriptConsoleMessageDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one JavaScriptConsoleMessage handler. Handler equality uses Delegate.Equals, not
        /// reference identity.
        /// </summary>
        public void remove_JavaScriptConsoleMessage(_DBrowserEvents_JavaScriptConsoleMessageEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_JavaScriptConsoleMessageDelegate != null) 
                                    && sinkHelper.m_JavaScriptConsoleMessageDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // The cookie identifies exactly one advise, so other helpers holding
                            // the same delegate stay connected.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a PrintOptions handler under the shared lock and records it in the helper list.
        /// </summary>
        public void add_PrintOptions(_DBrowserEvents_PrintOptionsEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The COM source holds the helper from here on. The list entry added below is how
                // the provider finds it again to disconnect.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_PrintOptionsDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one PrintOptions handler. A null handler never matches, because the stored
        /// delegate must be non-null before Equals is called.
        /// </summary>
        public void remove_PrintOptions(_DBrowserEvents_PrintOptionsEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_PrintOptionsDelegate != null) 
                                    && sinkHelper.m_PrintOptionsDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count == 1 is tested against the size before removal. It tests for
                            // the last entry of any event, not for the number of PrintOptions
                            // helpers.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a Close handler. If the provider has released its connection point, this is the
        /// call that reconnects through Init.
        /// </summary>
        public void add_Close(_DBrowserEvents_CloseEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_CloseDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one Close handler using the same search loop as every other remove.
        /// </summary>
        public void remove_Close(_DBrowserEvents_CloseEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_CloseDelegate != null) 
                                    && sinkHelper.m_CloseDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvise uses the connection point still held. It runs before the
                            // release check, so the release never comes before the last
                            // disconnect.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a PopupCreated handler. The helper is appended only after Advise and the field
        /// assignments, so code holding the lock never sees a half-set entry.
        /// </summary>
        public void add_PopupCreated(_DBrowserEvents_PopupCreatedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_PopupCreatedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one PopupCreated handler. Once the last helper of any event is removed, later
        /// removes find a null list and do nothing.
        /// </summary>
        public void remove_PopupCreated(_DBrowserEvents_PopupCreatedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_PopupCreatedDelegate != null) 
                                    && sinkHelper.m_PopupCreatedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                // Drops the wrapper's reference to the connection point. The field
                                // is nulled next, so the provider never uses this wrapper again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a DownloadStarted handler, creating the connection point on first use.
        /// </summary>
        public void add_DownloadStarted(_DBrowserEvents_DownloadStartedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // An exception from Advise propagates out of the lock. m_ConnectionPoint and the
                // list keep what Init set, so a later add can still proceed.
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DownloadStartedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one DownloadStarted handler. The loop bound is fixed before the search, which is
        /// enough because only one element is ever removed.
        /// </summary>
        public void remove_DownloadStarted(_DBrowserEvents_DownloadStartedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_DownloadStartedDelegate != null) 
                                    && sinkHelper.m_DownloadStartedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a StatusChanged handler. Each handler gets its own Advise, so the source calls
        /// every advised helper separately.
        /// </summary>
        public void add_StatusChanged(_DBrowserEvents_StatusChangedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_StatusChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes the first StatusChanged helper equal to handler. Later matching helpers stay
        /// advised until further removes.
        /// </summary>
        public void remove_StatusChanged(_DBrowserEvents_StatusChangedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_StatusChangedDelegate != null) 
                                    && sinkHelper.m_StatusChangedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // Revoking the cookie stops the source from calling this helper. After
                            // RemoveAt the provider no longer references the helper.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a NavStateChanged handler. The list keeps a managed reference to each advised
        /// helper, so the provider can reach every cookie it still has to revoke.
        /// </summary>
        public void add_NavStateChanged(_DBrowserEvents_NavStateChangedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_NavStateChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one NavStateChanged handler. A list left empty by a failed first Advise is
        /// simply iterated zero times.
        /// </summary>
        public void remove_NavStateChanged(_DBrowserEvents_NavStateChangedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_NavStateChangedDelegate != null) 
                                    && sinkHelper.m_NavStateChangedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a FocusTaken handler. FocusGained, FocusTaken and FocusSet each use their own
        /// helper field and are matched separately on removal.
        /// </summary>
        public void add_FocusTaken(_DBrowserEvents_FocusTakenEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_FocusTakenDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        public void remove_FocusTaken(_DBrowserEvents_FocusTakenEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        // Only helpers created by add_FocusTaken get this field from their add, so
                        // the match is confined to FocusTaken subscriptions.
                        if (((sinkHelper.m_FocusTakenDelegate != null) 
                                    && sinkHelper.m_FocusTakenDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a FocusSet handler by the common path. The add methods differ only in the helper
        /// field they fill.
        /// </summary>
        public void add_FocusSet(_DBrowserEvents_FocusSetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_FocusSetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one FocusSet handler. The remove methods differ only in the helper field they
        /// compare.
        /// </summary>
        public void remove_FocusSet(_DBrowserEvents_FocusSetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_FocusSetDelegate != null) 
                                    && sinkHelper.m_FocusSetDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: helpers for FocusSet, FocusTaken and FocusGained give count
                            // 3, so removing the FocusSet one keeps the connection point for the
                            // other two.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a ContentsSizeChanged handler. The lock covers Init, Advise and the list append
        /// together.
        /// </summary>
        public void add_ContentsSizeChanged(_DBrowserEvents_ContentsSizeChangedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ContentsSizeChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        public void remove_ContentsSizeChanged(_DBrowserEvents_ContentsSizeChangedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_ContentsSizeChangedDelegate != null) 
                                    && sinkHelper.m_ContentsSizeChangedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvise is called with the lock still held, so no other add or
                            // remove on this provider runs until it returns.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a PropertyGet handler. PropertyGet and AsyncPropertyGet have separate fields, so
        /// each needs its own remove.
        /// </summary>
        public void add_PropertyGet(_DBrowserEvents_PropertyGetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_PropertyGetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one PropertyGet handler. AsyncPropertyGet helpers are not touched because only
        /// the PropertyGet field is read.
        /// </summary>
        public void remove_PropertyGet(_DBrowserEvents_PropertyGetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_PropertyGetDelegate != null) 
                                    && sinkHelper.m_PropertyGetDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a PropertySet handler by the shared lazy-Init and Advise path.
        /// </summary>
        public void add_PropertySet(_DBrowserEvents_PropertySetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_PropertySetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one PropertySet handler. Matching, removal, Unadvise and the release on the last
        /// entry follow the same steps as every other remove.
        /// </summary>
        public void remove_PropertySet(_DBrowserEvents_PropertySetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_PropertySetDelegate != null) 
                                    && sinkHelper.m_PropertySetDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: with only this PropertySet helper left, count is 1. After
                            // Unadvise the wrapper is released, and a later add must run Init
                            // again.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds an AsyncPropertyGet handler. The provider itself does nothing asynchronous; it only
        /// records and advises the helper.
        /// </summary>
        public void add_AsyncPropertyGet(_DBrowserEvents_AsyncPropertyGetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AsyncPropertyGetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        public void remove_AsyncPropertyGet(_DBrowserEvents_AsyncPropertyGetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_AsyncPropertyGetDelegate != null) 
                                    && sinkHelper.m_AsyncPropertyGetDelegate.Equals(handler))) {
                            // The entry leaves the shared list at the found index, and entries for
                            // other events keep their relative order.
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds an AsyncPropertySet handler with a helper and cookie of its own.
        /// </summary>
        public void add_AsyncPropertySet(_DBrowserEvents_AsyncPropertySetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AsyncPropertySetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one AsyncPropertySet handler. When no helper matches, the loop ends after count
        /// iterations with no change.
        /// </summary>
        public void remove_AsyncPropertySet(_DBrowserEvents_AsyncPropertySetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_AsyncPropertySetDelegate != null) 
                                    && sinkHelper.m_AsyncPropertySetDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds an EventGet handler. EventGet and EventSet are stored in separate fields and
        /// removed independently.
        /// </summary>
        public void add_EventGet(_DBrowserEvents_EventGetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_EventGetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        public void remove_EventGet(_DBrowserEvents_EventGetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_EventGetDelegate != null) 
                                    && sinkHelper.m_EventGetDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // The release happens only on the last entry, so removing an EventGet
                            // handler never disconnects handlers of other events.
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds an EventSet handler by the common path of lazy Init, Advise and list append.
        /// </summary>
        public void add_EventSet(_DBrowserEvents_EventSetEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_EventSetDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one EventSet handler. Repeated calls after the list was nulled return
        /// immediately.
        /// </summary>
        public void remove_EventSet(_DBrowserEvents_EventSetEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_EventSetDelegate != null) 
                                    && sinkHelper.m_EventSetDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a JSContextCreated handler. JSContextCreated and JSContextReleased are independent
        /// subscriptions with their own helpers.
        /// </summary>
        public void add_JSContextCreated(_DBrowserEvents_JSContextCreatedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_JSContextCreatedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one JSContextCreated handler. This does not remove a JSContextReleased handler,
        /// even if both were added together.
        /// </summary>
        public void remove_JSContextCreated(_DBrowserEvents_JSContextCreatedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_JSContextCreatedDelegate != null) 
                                    && sinkHelper.m_JSContextCreatedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds a JSContextReleased handler on the shared connection point.
        /// </summary>
        public void add_JSContextReleased(_DBrowserEvents_JSContextReleasedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_JSContextReleasedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        public void remove_JSContextReleased(_DBrowserEvents_JSContextReleasedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_JSContextReleasedDelegate != null) 
                                    && sinkHelper.m_JSContextReleasedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // The stored cookie is the one Advise returned for this helper in
                            // add_JSContextReleased.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Adds an AfterCreated handler. Like every add, it can throw from Init before any helper
        /// is created, for example with a NullReferenceException when the container has been
        /// collected.
        /// </summary>
        public void add_AfterCreated(_DBrowserEvents_AfterCreatedEventHandler handler) {
            // Make sure that we are thread safe (don't want multiple threads doing Init() over and over)
            lock (this) {
                if ((m_ConnectionPoint == null)) {
                    this.Init();
                }
                _DBrowserEvents_SinkHelper sinkHelper = new  _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(((System.Object)(sinkHelper)), out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_AfterCreatedDelegate = handler;
                this.m_aEventSinkHelpers.Add(((System.Object)(sinkHelper)));
            }
        }
        
        /// <summary>
        /// Removes one AfterCreated handler. The removal that empties the list, for any event,
        /// leaves the provider as the constructor left it, ready for a fresh Init.
        /// </summary>
        public void remove_AfterCreated(_DBrowserEvents_AfterCreatedEventHandler handler) {
            lock (this) {
                if ((m_aEventSinkHelpers != null)) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < count); i = (i + 1)) {
                        _DBrowserEvents_SinkHelper sinkHelper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((sinkHelper.m_AfterCreatedDelegate != null) 
                                    && sinkHelper.m_AfterCreatedDelegate.Equals(handler))) {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if ((count == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Stores the container only as a weak reference. The cast runs now, so an object without
        /// IConnectionPointContainer fails with InvalidCastException here rather than at the first
        /// add. A null container passes the cast and fails later in Init with
        /// NullReferenceException. No connection point is fetched until an add runs.
        /// </summary>
        public _DBrowserEvents_EventProvider(object container) {
            // trackResurrection false makes Target null as soon as the container is collected,
            // without waiting for its finalization.
            m_wkConnectionPointContainer = new System.WeakReference(((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(container)), false);
        }
        
        /// <summary>
        /// Finalize is looked up on object and invoked on this instance through reflection.
        /// MethodInfo.Invoke dispatches virtually, so the Finalize that applies to this instance's
        /// type runs now. Dispose itself neither unadvises helpers nor releases m_ConnectionPoint.
        /// </summary>
        public void Dispose() {
            typeof(object).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            // Keeps the garbage collector from running Finalize again after it has just run here.
            System.GC.SuppressFinalize(this);
        }
    }
}
