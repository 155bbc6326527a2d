/*
 * Bridges COM connection-point events from a browser object to .NET delegates. The constructor
 * keeps the event source only through a weak reference. The first add_ call runs Init, which asks
 * that container for one connection point by a fixed interface GUID and creates the helper list.
 * Each add_ method creates a new sink helper, advises it on that connection point, stores the
 * returned cookie and one delegate in it, and appends it to a single list shared by every event
 * kind. Each remove_ method finds the first helper whose delegate of its kind equals the argument,
 * removes and unadvises it, and when it was the last helper of any kind, releases the connection
 * point and drops the list so the next add_ reconnects. All add_ and remove_ calls lock on the
 * instance itself, and Dispose invokes the type's Finalize method through reflection.
 */
namespace BelreVo.Interop.BrowserMp
{

    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;


    internal sealed partial class _DBrowserEvents_EventProvider : _DBrowserEvents_Event, System.IDisposable
    {

        /// <summary>
        /// Weak reference to the container passed to the constructor. Init reads its Target each
        /// time it runs, so the container has to stay reachable through some other reference for a
        /// later subscription to connect.
        /// </summary>
        private System.WeakReference m_wkConnectionPointContainer;
        /// <summary>
        /// One sink helper per successful add_ call, mixed across all event kinds. It is null
        /// before the first Init and again after the last helper is removed, and a null list is how
        /// the remove_ methods know there is nothing to search.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// The connection point found by Init and shared by every helper in the list. Null means
        /// not yet connected or already released, and each add_ method tests it to decide whether
        /// Init must run first.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Connects lazily: it looks up the connection point for the events interface on the
        /// container and starts an empty helper list. It is called only from add_ methods, while
        /// the instance lock is held and only when m_ConnectionPoint is null.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pCPoint = default(System.Runtime.InteropServices.ComTypes.IConnectionPoint);
            // The interface ID passed to FindConnectionPoint is built from a fixed 16-byte array;
            // the Guid(byte[]) constructor requires exactly 16 bytes.
            System.Guid TempGUID = new System.Guid(new byte[] {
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
            ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref TempGUID, out pCPoint);
            // Assigned only after FindConnectionPoint returns. If the lookup throws,
            // m_ConnectionPoint stays null and the next add_ call runs Init again. The lookup
            // throws a NullReferenceException when the weak reference's Target is null, and a
            // COMException when the container reports a failure such as having no such connection
            // point.
            m_ConnectionPoint = pCPoint;
            // A fresh list replaces any earlier one. This runs only when m_ConnectionPoint was
            // null, and after a full release the list is also null at that point, so no live
            // helper is lost.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        /// <summary>
        /// Subscribes one handler. Every call creates and advises a separate helper, even for a
        /// delegate already subscribed, so adding the same handler twice yields two helpers with
        /// two cookies, and two removals are needed to drop both.
        /// </summary>
        public void add_AddressChanged(_DBrowserEvents_AddressChangedEventHandler EventSink)
        {
            // Locks on the instance so that Init, Advise and the list update act as one step
            // relative to every other add_ and remove_ method on this object. Any other code that
            // locks on the same object contends with these methods.
            System.Threading.Monitor.Enter(this);
            try
            {
                // True on the very first subscription, and again after the last helper of any kind
                // was removed and the connection point released.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                // Each subscription gets its own helper object, and that helper is the sink object
                // handed to the connection point.
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Advise registers the helper with the event source and returns a cookie for this
                // registration. If it throws, the helper is never stored, and the finally block
                // still releases the lock.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                // Kept on the helper because the matching remove_ method must pass this exact
                // cookie to Unadvise to end this one registration.
                SinkHelper.m_dwCookie = cookie;
                // Only this event's delegate field is set on the new helper, and
                // remove_AddressChanged matches helpers by this field alone.
                SinkHelper.m_AddressChangedDelegate = EventSink;
                // Appended last, so the list holds only helpers whose Advise succeeded.
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                // Runs on success and on any exception from Init or Advise, so the lock is never
                // left held.
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes one handler: it scans the shared list from the front, removes the first
        /// helper whose AddressChanged delegate equals EventSink and unadvises it. Nothing changes
        /// when the list is null or empty or holds no match. A null EventSink also changes nothing,
        /// because a delegate's Equals(null) is false.
        /// </summary>
        public void remove_AddressChanged(_DBrowserEvents_AddressChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // A null list means either that Init has not run yet or that the last helper was
                // removed and the connection point released, so there is nothing to unadvise.
                if ((m_aEventSinkHelpers != null))
                {
                    // Counts helpers of every event kind and is read before any removal. It later
                    // decides whether this removal empties the list.
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    // Guards the do-while so that index 0 of an empty list is never read.
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            // Delegate Equals compares target and method, and the invocation lists
                            // of combined delegates, so the same method bound to a different
                            // instance does not match. A helper whose AddressChanged field is null
                            // is skipped without calling Equals.
                            if (((null != helper.m_AddressChangedDelegate) 
                                        && ((helper.m_AddressChangedDelegate.Equals(EventSink) == true))))
                            {
                                // The helper leaves the list before Unadvise is called, so if
                                // Unadvise throws, the list no longer holds it. Index i needs no
                                // adjustment, because the loop stops right after this removal.
                                m_aEventSinkHelpers.RemoveAt(i);
                                // Passes the cookie saved by add_AddressChanged to end that
                                // helper's registration on the connection point.
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // Other helpers existed before this removal, so the connection
                                // point stays in use. Example: with helpers [A, B, C], removing B
                                // finds it at i = 1 with count 3, and the loop breaks, leaving [A,
                                // C].
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Reached only when this was the single helper of any event kind,
                                // that is, when count was 1. The runtime callable wrapper is
                                // released and both fields are cleared, so the next add_ call
                                // reconnects through Init. Example: once [A, C] has shrunk to [C],
                                // removing C sees count 1 and lands here.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            // No match at this index, so the next helper is tested, up to count -
                            // 1.
                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                // Released on every path, including an exception from Unadvise or
                // ReleaseComObject.
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Uses the same subscribe sequence as add_AddressChanged, and only the delegate field
        /// written on the helper differs. The helper joins the list that every event kind shares,
        /// so a Browse subscription keeps the connection point open for all of them.
        /// </summary>
        public void add_Browse(_DBrowserEvents_BrowseEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // The Browse delegate is stored after Advise has returned, on a helper that is
                // already registered with the source.
                SinkHelper.m_BrowseDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes at most one helper per call: the first one in list order whose Browse delegate
        /// equals EventSink. A second identical subscription needs a second call.
        /// </summary>
        public void remove_Browse(_DBrowserEvents_BrowseEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_BrowseDelegate) 
                                        && ((helper.m_BrowseDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // Example: one Browse helper plus one LoadEnded helper give count
                                // 2, so removing the Browse handler breaks here, and the
                                // connection point stays open for LoadEnded.
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a ContextMenu handler. If m_ConnectionPoint is null and Init throws, no
        /// helper is created, and the exception leaves through the finally block with the lock
        /// released.
        /// </summary>
        public void add_ContextMenu(_DBrowserEvents_ContextMenuEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The out parameter replaces the local 0. The value obtained here is what
                // remove_ContextMenu later hands back to Unadvise.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_ContextMenuDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a ContextMenu handler with the same scan, remove, unadvise and possible
        /// release steps as the other remove_ methods, under the same instance lock.
        /// </summary>
        public void remove_ContextMenu(_DBrowserEvents_ContextMenuEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_ContextMenuDelegate) 
                                        && ((helper.m_ContextMenuDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // The list held exactly this one helper. Releasing it here and
                                // nulling m_ConnectionPoint means that a later add_ call for any
                                // event will call FindConnectionPoint again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a FocusGained subscription as a new helper advised on the shared connection point.
        /// Callers on several threads are serialized by the lock on this object.
        /// </summary>
        public void add_FocusGained(_DBrowserEvents_FocusGainedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // After a full release, this check sends the call back through Init, which also
                // recreates the helper list that the release set to null.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_FocusGainedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Scans for a FocusGained helper that matches EventSink. When the list is null, it returns
        /// without touching m_ConnectionPoint.
        /// </summary>
        public void remove_FocusGained(_DBrowserEvents_FocusGainedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            // The null test runs first, so Equals is never called through a null
                            // field, and helpers that hold only another event's delegate fall
                            // through here.
                            if (((null != helper.m_FocusGainedDelegate) 
                                        && ((helper.m_FocusGainedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a FunctionCalled handler by advising a new helper. The list entry and the
        /// stored cookie together let remove_FunctionCalled undo the registration.
        /// </summary>
        public void add_FunctionCalled(_DBrowserEvents_FunctionCalledEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // This field is what remove_FunctionCalled compares against, so a handler passed
                // here can be removed later only by an equal delegate.
                SinkHelper.m_FunctionCalledDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first FunctionCalled helper equal to EventSink. Because count is read once
        /// and the loop exits right after any removal, the index never runs past the shrinking
        /// list.
        /// </summary>
        public void remove_FunctionCalled(_DBrowserEvents_FunctionCalledEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_FunctionCalledDelegate) 
                                        && ((helper.m_FunctionCalledDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Only the last helper in the whole list reaches this release;
                                // removing a FunctionCalled handler while other events still have
                                // helpers keeps the connection alive.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a PromiseFunctionCalled handler through the shared, lazily created connection
        /// point. The lock covers both Init and Advise, so two first subscribers cannot both run
        /// Init.
        /// </summary>
        public void add_PromiseFunctionCalled(_DBrowserEvents_PromiseFunctionCalledEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Advise runs while the lock is held, so a concurrent remove_ call cannot release
                // m_ConnectionPoint between the null check and this call.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_PromiseFunctionCalledDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one PromiseFunctionCalled subscription. Matching uses delegate equality, not the
        /// helper object, so any delegate equal to the one added will remove it.
        /// </summary>
        public void remove_PromiseFunctionCalled(_DBrowserEvents_PromiseFunctionCalledEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_PromiseFunctionCalledDelegate) 
                                        && ((helper.m_PromiseFunctionCalledDelegate.Equals(EventSink) == true))))
                            {
                                // Removing at index i is correct because i still points at the
                                // helper that was just tested.
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a LoadEnded handler. The new helper goes after all existing ones, so removals,
        /// which scan from index 0, find older subscriptions first.
        /// </summary>
        public void add_LoadEnded(_DBrowserEvents_LoadEndedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Sets the LoadEnded field on the helper just advised, which is the field
                // remove_LoadEnded tests.
                SinkHelper.m_LoadEndedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a LoadEnded handler. When the same handler was added more than once, the
        /// earliest helper is the one removed.
        /// </summary>
        public void remove_LoadEnded(_DBrowserEvents_LoadEndedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_LoadEndedDelegate) 
                                        && ((helper.m_LoadEndedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Releases the wrapper that Init obtained through
                                // FindConnectionPoint. The fields are nulled right after, so no
                                // later call uses the released object.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a LoadFailed handler as one more helper on the shared connection point.
        /// </summary>
        public void add_LoadFailed(_DBrowserEvents_LoadFailedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Each Advise call creates its own registration and cookie, so two helpers holding
                // the same delegate still have separate registrations.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_LoadFailedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one LoadFailed subscription. The do-while visits indexes 0 to count - 1 and
        /// stops at the first match.
        /// </summary>
        public void remove_LoadFailed(_DBrowserEvents_LoadFailedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_LoadFailedDelegate) 
                                        && ((helper.m_LoadFailedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // Example: count 4 on entry means three helpers remain after
                                // RemoveAt, so the break keeps the connection point and the list
                                // in place.
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a LoadStarted handler. Nothing is added to the list unless Init, when it is
        /// needed, and Advise both succeed.
        /// </summary>
        public void add_LoadStarted(_DBrowserEvents_LoadStartedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // A helper created by this method has only its LoadStarted field set here, and
                // only remove_LoadStarted can find it.
                SinkHelper.m_LoadStartedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a LoadStarted handler. An unknown handler leaves the list, the cookies and
        /// the connection point unchanged.
        /// </summary>
        public void remove_LoadStarted(_DBrowserEvents_LoadStartedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_LoadStartedDelegate) 
                                        && ((helper.m_LoadStartedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Together with the nulling below, this returns the provider to
                                // the state it had right after construction, apart from the weak
                                // reference, which is kept.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a TitleChanged handler using the same lock, lazy Init, Advise and append sequence
        /// as every other add_ method.
        /// </summary>
        public void add_TitleChanged(_DBrowserEvents_TitleChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // If the source refuses the advise, the exception propagates to the caller, and
                // the provider keeps whatever helpers it already had.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_TitleChangedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first TitleChanged helper equal to EventSink and unadvises it, and releases
        /// the connection point only when the list held nothing else.
        /// </summary>
        public void remove_TitleChanged(_DBrowserEvents_TitleChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_TitleChangedDelegate) 
                                        && ((helper.m_TitleChangedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Count 1 on entry means the list is now empty, so the connection
                                // point and the list are dropped rather than kept around empty.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a ContextMenuEx handler. It is kept apart from ContextMenu because each kind
        /// has its own delegate field on the helper.
        /// </summary>
        public void add_ContextMenuEx(_DBrowserEvents_ContextMenuExEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Stored in the ContextMenuEx field, so remove_ContextMenu, which tests a
                // different field, can never remove this helper.
                SinkHelper.m_ContextMenuExDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a ContextMenuEx handler. A helper created by add_ContextMenu is not matched
        /// here, even for the same target method, because its ContextMenuEx field is not the one
        /// that add_ContextMenu set.
        /// </summary>
        public void remove_ContextMenuEx(_DBrowserEvents_ContextMenuExEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_ContextMenuExDelegate) 
                                        && ((helper.m_ContextMenuExDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                // Ends the registration identified by the cookie saved when the
                                // helper was advised.
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a JavaScriptConsoleMessage handler. Like every add_ method, it requires that the
        /// weak reference still resolves to the container whenever Init has to run.
        /// </summary>
        public void add_JavaScriptConsoleMessage(_DBrowserEvents_JavaScriptConsoleMessageEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The cookie is written into the local by Advise, then copied onto the helper so
                // that the removal can find it.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_JavaScriptConsoleMessageDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one JavaScriptConsoleMessage subscription by delegate equality, scanning helpers
        /// of all kinds in insertion order.
        /// </summary>
        public void remove_JavaScriptConsoleMessage(_DBrowserEvents_JavaScriptConsoleMessageEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_JavaScriptConsoleMessageDelegate) 
                                        && ((helper.m_JavaScriptConsoleMessageDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Release is tied to the overall helper count, not to the number
                                // of JavaScriptConsoleMessage helpers, so removing the last
                                // handler of this kind does not disconnect other kinds.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a PrintOptions handler by creating, advising and storing a dedicated helper.
        /// </summary>
        public void add_PrintOptions(_DBrowserEvents_PrintOptionsEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // The PrintOptions field is set only after the cookie, so both are in place before
                // the helper becomes visible in the list.
                SinkHelper.m_PrintOptionsDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a PrintOptions handler. A call made while the list is null, before any
        /// subscription or after a full release, returns without effect.
        /// </summary>
        public void remove_PrintOptions(_DBrowserEvents_PrintOptionsEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            // Helpers for other events usually fail this test, and the loop moves
                            // on to the next index.
                            if (((null != helper.m_PrintOptionsDelegate) 
                                        && ((helper.m_PrintOptionsDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a Close handler. This works like the other add_ methods and shares their connection
        /// point and list.
        /// </summary>
        public void add_Close(_DBrowserEvents_CloseEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Runs under the instance lock, so the helper list and m_ConnectionPoint cannot
                // change between Init and this call.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_CloseDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first helper whose Close delegate equals EventSink, unadvises it, and
        /// disconnects when it was the only helper of any kind.
        /// </summary>
        public void remove_Close(_DBrowserEvents_CloseEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_CloseDelegate) 
                                        && ((helper.m_CloseDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Reached only after Unadvise succeeded for the last helper. If
                                // Unadvise throws, this release is skipped and m_ConnectionPoint
                                // keeps its value, although the helper has already left the list.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a PopupCreated handler as a new advised helper appended to the shared list.
        /// </summary>
        public void add_PopupCreated(_DBrowserEvents_PopupCreatedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Only this field is assigned on the helper here; remove_PopupCreated looks at
                // this field alone when matching.
                SinkHelper.m_PopupCreatedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a PopupCreated handler. Only one helper is removed per call, even if
        /// several equal delegates were added.
        /// </summary>
        public void remove_PopupCreated(_DBrowserEvents_PopupCreatedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_PopupCreatedDelegate) 
                                        && ((helper.m_PopupCreatedDelegate.Equals(EventSink) == true))))
                            {
                                // RemoveAt shifts later helpers down by one, which is harmless
                                // here because the loop ends immediately afterwards.
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a DownloadStarted handler. The connection is created on demand if this is the first
        /// subscription since construction or since the last full release.
        /// </summary>
        public void add_DownloadStarted(_DBrowserEvents_DownloadStartedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The helper is passed as the sink object, and the returned cookie is unique to
                // this registration on this connection point.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_DownloadStartedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one DownloadStarted subscription and disconnects from the source when no helpers
        /// of any kind remain.
        /// </summary>
        public void remove_DownloadStarted(_DBrowserEvents_DownloadStartedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_DownloadStartedDelegate) 
                                        && ((helper.m_DownloadStartedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // The wrapper is released only here, inside a remove_ method, so
                                // subscribing and unsubscribing each event kind in turn can
                                // connect and disconnect repeatedly.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a StatusChanged handler with the standard lock, connect-if-needed, advise and
        /// append steps.
        /// </summary>
        public void add_StatusChanged(_DBrowserEvents_StatusChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Assigned after Advise, on the helper already registered with the source, and
                // read again during removal.
                SinkHelper.m_StatusChangedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first matching StatusChanged helper. When no helper matches, the loop runs
        /// to count and exits with nothing changed.
        /// </summary>
        public void remove_StatusChanged(_DBrowserEvents_StatusChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_StatusChangedDelegate) 
                                        && ((helper.m_StatusChangedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                // Unadvise uses the removed helper's own cookie, so the
                                // registrations of other helpers stay untouched.
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a NavStateChanged handler on the shared connection point, creating it first when
        /// needed.
        /// </summary>
        public void add_NavStateChanged(_DBrowserEvents_NavStateChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // Init runs inside the same try block, so an exception thrown while connecting
                // still releases the lock through finally.
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_NavStateChangedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a NavStateChanged handler, under the same rules for matching, ordering and
        /// release as the other remove_ methods.
        /// </summary>
        public void remove_NavStateChanged(_DBrowserEvents_NavStateChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_NavStateChangedDelegate) 
                                        && ((helper.m_NavStateChangedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    // Breaking here keeps both m_ConnectionPoint and the list
                                    // alive for the helpers still registered.
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a FocusTaken handler. A duplicate subscription is not detected, and a second
        /// helper and cookie are created.
        /// </summary>
        public void add_FocusTaken(_DBrowserEvents_FocusTakenEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Each call here adds one more registration on the source, and each registration
                // stays active until a matching remove_FocusTaken unadvises it.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_FocusTakenDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one FocusTaken subscription, picking the earliest helper whose FocusTaken
        /// delegate equals EventSink.
        /// </summary>
        public void remove_FocusTaken(_DBrowserEvents_FocusTakenEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_FocusTakenDelegate) 
                                        && ((helper.m_FocusTakenDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Released only when the helper just removed was the only entry,
                                // with count 1 on entry.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a FocusSet handler as its own advised helper in the shared list.
        /// </summary>
        public void add_FocusSet(_DBrowserEvents_FocusSetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Sets the field that remove_FocusSet compares, and leaves the other delegate
                // fields as the helper's constructor left them.
                SinkHelper.m_FocusSetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a FocusSet handler. Removal is ordered: the helper leaves the list, then it
        /// is unadvised, then the connection point is released if it was the last helper.
        /// </summary>
        public void remove_FocusSet(_DBrowserEvents_FocusSetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            // Delegate equality decides the match, so a new delegate instance
                            // built from the same target and method still matches.
                            if (((null != helper.m_FocusSetDelegate) 
                                        && ((helper.m_FocusSetDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a ContentsSizeChanged handler. A failing Init or Advise leaves the list
        /// exactly as it was.
        /// </summary>
        public void add_ContentsSizeChanged(_DBrowserEvents_ContentsSizeChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Advise may be called many times on the same connection point, once per
                // subscription, whatever the event kind.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_ContentsSizeChangedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first ContentsSizeChanged helper equal to EventSink. Helpers of other kinds
        /// count toward count but are never removed by this method.
        /// </summary>
        public void remove_ContentsSizeChanged(_DBrowserEvents_ContentsSizeChangedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_ContentsSizeChangedDelegate) 
                                        && ((helper.m_ContentsSizeChangedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Example: a list [ContentsSizeChanged] alone gives count 1, so
                                // removing it releases the connection, and both fields become
                                // null.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a PropertyGet handler. It follows the same flow as the other add_ methods: lock,
        /// connect if needed, advise, store cookie and delegate, append.
        /// </summary>
        public void add_PropertyGet(_DBrowserEvents_PropertyGetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // This is the only delegate set on this helper by this method, and it links the
                // helper to remove_PropertyGet.
                SinkHelper.m_PropertyGetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a PropertyGet handler. It does nothing when called before any add_ method
        /// or after the list was dropped.
        /// </summary>
        public void remove_PropertyGet(_DBrowserEvents_PropertyGetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_PropertyGetDelegate) 
                                        && ((helper.m_PropertyGetDelegate.Equals(EventSink) == true))))
                            {
                                // The helper is taken out of the shared list first, so later scans
                                // by any remove_ method no longer see it.
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a PropertySet handler with a new helper and cookie. The same handler can be
        /// registered more than once.
        /// </summary>
        public void add_PropertySet(_DBrowserEvents_PropertySetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The helper becomes reachable from the source once Advise returns, and it enters
                // the list only after its fields are set.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_PropertySetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one PropertySet subscription. The count read at the start includes helpers of
        /// every event kind.
        /// </summary>
        public void remove_PropertySet(_DBrowserEvents_PropertySetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_PropertySetDelegate) 
                                        && ((helper.m_PropertySetDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Disconnects from the source only when the list is now empty.
                                // Otherwise the break above has already left the loop.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds an AsyncPropertyGet handler on the shared connection point, calling Init when it is
        /// null.
        /// </summary>
        public void add_AsyncPropertyGet(_DBrowserEvents_AsyncPropertyGetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Stored in the AsyncPropertyGet field. PropertyGet and AsyncPropertyGet helpers
                // are told apart only by which field is set.
                SinkHelper.m_AsyncPropertyGetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes an AsyncPropertyGet handler. A helper added through add_PropertyGet is not
        /// matched here.
        /// </summary>
        public void remove_AsyncPropertyGet(_DBrowserEvents_AsyncPropertyGetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_AsyncPropertyGetDelegate) 
                                        && ((helper.m_AsyncPropertyGetDelegate.Equals(EventSink) == true))))
                            {
                                // The removal happens under the lock, so another add_ or remove_
                                // call cannot see the list while this helper is half removed.
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes an AsyncPropertySet handler. Every subscription holds one registration on the
        /// source until it is removed.
        /// </summary>
        public void add_AsyncPropertySet(_DBrowserEvents_AsyncPropertySetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The cookie from this call is the only handle that remove_AsyncPropertySet has
                // for ending the registration.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_AsyncPropertySetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the earliest AsyncPropertySet helper whose delegate equals EventSink, and ends
        /// its registration.
        /// </summary>
        public void remove_AsyncPropertySet(_DBrowserEvents_AsyncPropertySetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_AsyncPropertySetDelegate) 
                                        && ((helper.m_AsyncPropertySetDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Reached only when count was 1. The release and the nulling leave
                                // the provider ready to reconnect on the next add_ call.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds an EventGet handler. The helper list and connection point are the same ones used by
        /// every other event kind.
        /// </summary>
        public void add_EventGet(_DBrowserEvents_EventGetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // The delegate goes into the EventGet field, which is the only field
                // remove_EventGet inspects.
                SinkHelper.m_EventGetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes an EventGet handler. It returns immediately when the list is null and
        /// leaves everything unchanged when nothing matches.
        /// </summary>
        public void remove_EventGet(_DBrowserEvents_EventGetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_EventGetDelegate) 
                                        && ((helper.m_EventGetDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Example: after two EventGet handlers were added and one was
                                // removed, removing the second sees count 1 and disconnects here.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes an EventSet handler by advising a new helper and appending it to the shared
        /// list.
        /// </summary>
        public void add_EventSet(_DBrowserEvents_EventSetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // The helper is advised before the EventSet field is set, and both happen before
                // the helper is added to the list.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_EventSetDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one EventSet subscription, keeping the connection open while helpers of any kind
        /// remain.
        /// </summary>
        public void remove_EventSet(_DBrowserEvents_EventSetEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_EventSetDelegate) 
                                        && ((helper.m_EventSetDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Nulling m_aEventSinkHelpers here makes every remove_ method
                                // return early until an add_ call runs Init again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds a JSContextCreated handler with its own helper and cookie, connecting first if
        /// needed.
        /// </summary>
        public void add_JSContextCreated(_DBrowserEvents_JSContextCreatedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // This field marks the helper as a JSContextCreated subscription, and
                // remove_JSContextCreated matches on it.
                SinkHelper.m_JSContextCreatedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes a JSContextCreated handler. It matches the first equal delegate and removes
        /// only that helper.
        /// </summary>
        public void remove_JSContextCreated(_DBrowserEvents_JSContextCreatedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_JSContextCreatedDelegate) 
                                        && ((helper.m_JSContextCreatedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Release happens here only for the final helper in the shared
                                // list, and JSContextCreated is not treated differently from other
                                // kinds.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Subscribes a JSContextReleased handler. It needs the container to still be alive if the
        /// connection must be recreated.
        /// </summary>
        public void add_JSContextReleased(_DBrowserEvents_JSContextReleasedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                // Returns the cookie for this helper's registration. Without the cookie stored
                // below, the registration could not be ended by remove_JSContextReleased.
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                SinkHelper.m_JSContextReleasedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first JSContextReleased helper equal to EventSink and unadvises it under the
        /// instance lock.
        /// </summary>
        public void remove_JSContextReleased(_DBrowserEvents_JSContextReleasedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_JSContextReleasedDelegate) 
                                        && ((helper.m_JSContextReleasedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // The list held only this helper, so the provider disconnects and
                                // clears its state until the next add_ call.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Adds an AfterCreated handler. Like all add_ methods, it appends one helper per call,
        /// with no check for duplicates.
        /// </summary>
        public void add_AfterCreated(_DBrowserEvents_AfterCreatedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_ConnectionPoint == null))
                {
                    Init();
                }
                _DBrowserEvents_SinkHelper SinkHelper = new _DBrowserEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(SinkHelper, out cookie);
                SinkHelper.m_dwCookie = cookie;
                // Only the AfterCreated field is set, which makes remove_AfterCreated the only
                // method that can remove this helper.
                SinkHelper.m_AfterCreatedDelegate = EventSink;
                m_aEventSinkHelpers.Add(SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Unsubscribes an AfterCreated handler. The scan, removal, unadvise and possible release
        /// follow the same order as in every other remove_ method.
        /// </summary>
        public void remove_AfterCreated(_DBrowserEvents_AfterCreatedEventHandler EventSink)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((m_aEventSinkHelpers != null))
                {
                    int count = m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((0 < count))
                    {
                        do
                        {
                            _DBrowserEvents_SinkHelper helper = ((_DBrowserEvents_SinkHelper)(m_aEventSinkHelpers[i]));
                            if (((null != helper.m_AfterCreatedDelegate) 
                                        && ((helper.m_AfterCreatedDelegate.Equals(EventSink) == true))))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if ((1 < count))
                                {
                                    break;
                                }

                                // Reached when the removed helper was the sole entry. The
                                // connection point is released and both fields are cleared, so a
                                // later add_ call starts again with Init.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }

                            i = (i + 1);
                        }
                        while ((i < count));
                    }

                }

            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Stores the container without connecting. No connection-point call happens until the
        /// first add_ method runs Init. The cast to IConnectionPointContainer throws
        /// InvalidCastException if the object does not support that interface, so an unsuitable
        /// argument fails here rather than at the first subscription.
        /// </summary>
        public _DBrowserEvents_EventProvider(object connectionPointContainer)
        {
            // trackResurrection is false, so Target becomes null once the container is collected;
            // this provider holds no strong reference to it.
            m_wkConnectionPointContainer = new System.WeakReference(((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(connectionPointContainer)), false);
        }

        #region IDisposable Support

        /// <summary>
        /// Runs the type's Finalize method explicitly and then tells the garbage collector not to
        /// finalize this object, so Dispose does not end up with a second finalization later.
        /// </summary>
        public void Dispose()
        {
            // GetMethod looks up a non-public instance method named Finalize, and Invoke calls it
            // on this object with no arguments. Any exception thrown inside it arrives wrapped in
            // a TargetInvocationException.
            typeof(_DBrowserEvents_EventProvider).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            // Called after the explicit Finalize run, so the garbage collector does not finalize
            // this object a second time.
            System.GC.SuppressFinalize(this);
        }

        #endregion IDisposable Support
    }
}
