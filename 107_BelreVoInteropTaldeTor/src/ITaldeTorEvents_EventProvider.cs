/*
 * Connects .NET delegates to a COM object's outgoing event interface through the connection-point
 * protocol. The constructor keeps only a weak reference to the container. The first add_ call runs
 * Init, which finds the connection point and creates the helper list. Each add_ call creates a
 * fresh ITaldeTorEvents_SinkHelper holding one delegate, advises it on the connection point and
 * records the returned cookie. Each remove_ call finds the first helper holding an equal delegate,
 * unadvises it by cookie and drops it from the list. When the last helper goes, the connection
 * point is released and both fields return to null, so a later add_ starts again from Init; every
 * add and remove path locks on this instance.
 */
namespace BelreVo.Interop.TaldeTor
{
    internal sealed partial class ITaldeTorEvents_EventProvider : ITaldeTorEvents_Event, System.IDisposable
    {
        /// <summary>
        /// Held weakly so this provider does not by itself keep the COM container alive. Init reads
        /// Target, which is null once the container has been collected, and the cast-and-call there
        /// would then throw NullReferenceException.
        /// </summary>
        private System.WeakReference m_wkConnectionPointContainer;
        /// <summary>
        /// Holds one ITaldeTorEvents_SinkHelper per successful add_ call, for every event kind
        /// together. It is null before the first add_ and again after the last helper is removed,
        /// and the remove_ methods check for that before searching.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means not yet connected or fully released. Every add_ tests this field to decide
        /// whether Init must run first.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Must run under the instance lock, from an add_ method, because it replaces both
        /// m_ConnectionPoint and m_aEventSinkHelpers. It asks the container for the connection
        /// point of the event interface named by the GUID below. If that lookup fails, the error
        /// surfaces as an exception and neither field is assigned.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint connectionPoint = null;
            // The interface id is built from its 16 raw bytes and kept in a local, because
            // FindConnectionPoint takes it by reference.
            System.Guid tmpGuid = new System.Guid(new byte[]
            {
                114,
                135,
                78,
                84,
                202,
                197,
                21,
                71,
                169,
                59,
                200,
                252,
                245,
                186,
                120,
                135
            });
            ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)this.m_wkConnectionPointContainer.Target).FindConnectionPoint(ref tmpGuid, out connectionPoint);
            this.m_ConnectionPoint = (System.Runtime.InteropServices.ComTypes.IConnectionPoint)connectionPoint;
            // Starts an empty helper list alongside the newly obtained connection point. The
            // remove_ methods rely on both fields being set or cleared together.
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        /// <summary>
        /// Each call creates a separate sink and a separate advise connection. Adding the same
        /// delegate twice therefore yields two helpers and two cookies, and each needs its own
        /// remove_ call.
        /// </summary>
        public void add_OnError(ITaldeTorEvents_OnErrorEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    // Lazy connect: the first subscription of any event kind, or the first one
                    // after everything was removed, looks up the connection point here.
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                // Advise runs before the helper is listed, so if it throws, the list is left
                // unchanged and no cookie is recorded.
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                // The cookie is the only handle Unadvise accepts, so it is kept on the helper for
                // the matching remove_ call.
                eventSinkHelper.m_dwCookie = cookie;
                // Only the OnError slot of this helper is set here. The remove_ scans test their
                // own slot for null before comparing.
                eventSinkHelper.m_OnErrorDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Removes at most one subscription: the first listed helper whose OnError delegate equals
        /// the argument. A delegate that was never added, or a null argument, matches nothing and
        /// leaves all state as it was.
        /// </summary>
        public void remove_OnError(ITaldeTorEvents_OnErrorEventHandler value)
        {
            lock (this)
            {
                // A null list means nothing is connected, either never or since the last removal,
                // so there is nothing to unadvise.
                if (this.m_aEventSinkHelpers != null)
                {
                    // helperNum is the count before any removal. It covers helpers of every event
                    // kind, not only OnError ones.
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            // Delegate.Equals compares target and method, so a new delegate
                            // instance wrapping the same method on the same object still matches.
                            if ((eventSinkHelper.m_OnErrorDelegate != null) && (eventSinkHelper.m_OnErrorDelegate.Equals(value)))
                            {
                                // Removing by index inside the loop is harmless because every
                                // match leaves the loop right after, so the shifted indices are
                                // never read.
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                // Example: with one OnError and one OnInfo helper listed,
                                // helperNum is 2 here, so the connection point stays open for the
                                // OnInfo helper. A later remove_OnInfo sees helperNum 1 and falls
                                // through to the release below.
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                // Reached only when the helper just removed was the sole entry.
                                // ReleaseComObject drops the runtime callable wrapper's reference
                                // now rather than waiting for garbage collection.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                // Clearing both fields returns the provider to its initial state.
                                // The next add_ of any kind runs Init again, and until then
                                // remove_ calls stop at the null-list check.
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            // Advances only when there is no match; a match always leaves the loop
                            // through one of the two breaks.
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Follows the same steps as add_OnError, but the delegate goes into the helper's OnInfo
        /// slot. The helper list and connection point are shared with every other event kind.
        /// </summary>
        public void add_OnInfo(ITaldeTorEvents_OnInfoEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                // Advise can run while sinks of other kinds are already listed; each sink gets its
                // own cookie on the one shared connection point.
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnInfoDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Scans the shared list in insertion order and removes the first helper whose OnInfo
        /// delegate equals the argument. Helpers added for other kinds are passed over, since add_
        /// set only their own slot.
        /// </summary>
        public void remove_OnInfo(ITaldeTorEvents_OnInfoEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnInfoDelegate != null) && (eventSinkHelper.m_OnInfoDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                // Example: with three OnInfo helpers A, B and C listed, removing
                                // B's delegate sees helperNum 3. B is unadvised and dropped, while
                                // A and C stay connected.
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Holds the instance lock across Init, Advise and the list insert, so a concurrent remove_
        /// cannot release the connection point between the null check and Advise.
        /// </summary>
        public void add_OnWarning(ITaldeTorEvents_OnWarningEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                // The cookie local starts at default(int) and is overwritten by Advise. It is
                // stored only after Advise returns.
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnWarningDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Does nothing when the list is null, when it is empty, or when no OnWarning helper equals
        /// the argument. The 0 &lt; helperNum test keeps an empty list from being indexed.
        /// </summary>
        public void remove_OnWarning(ITaldeTorEvents_OnWarningEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnWarningDelegate != null) && (eventSinkHelper.m_OnWarningDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                // The release comes after Unadvise, so the connection point is
                                // still live for that final call.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Appends the new helper, so a later remove_OnUpdateComplete with an equal delegate takes
        /// the earliest-added one first.
        /// </summary>
        public void add_OnUpdateComplete(ITaldeTorEvents_OnUpdateCompleteEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                // The stored delegate is what remove_OnUpdateComplete later compares with Equals
                // to find this helper.
                eventSinkHelper.m_OnUpdateCompleteDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Uses the same first-match search, keyed on the OnUpdateComplete slot.
        /// </summary>
        public void remove_OnUpdateComplete(ITaldeTorEvents_OnUpdateCompleteEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnUpdateCompleteDelegate != null) && (eventSinkHelper.m_OnUpdateCompleteDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                // Only the pre-removal count matters here: helperNum 1 means the
                                // list is now empty and the shared connection point has no sinks
                                // left.
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Puts the delegate in the OnConfigDownloadStarted slot of a fresh helper. No check is
        /// made for an existing equal subscription, so duplicates accumulate one helper each.
        /// </summary>
        public void add_OnConfigDownloadStarted(ITaldeTorEvents_OnConfigDownloadStartedEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnConfigDownloadStartedDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Breaks after the first match, so a delegate added twice needs two calls to be fully
        /// removed.
        /// </summary>
        public void remove_OnConfigDownloadStarted(ITaldeTorEvents_OnConfigDownloadStartedEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnConfigDownloadStartedDelegate != null) && (eventSinkHelper.m_OnConfigDownloadStartedDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                // Example: after two adds of the same delegate, the first remove
                                // sees helperNum 2 and keeps the connection. The second sees
                                // helperNum 1, unadvises the last cookie and releases the
                                // connection point.
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// If Init or Advise throws, the exception leaves this method and the lock statement
        /// releases the lock. Earlier subscriptions stay intact.
        /// </summary>
        public void add_OnConfigDownloadComplete(ITaldeTorEvents_OnConfigDownloadCompleteEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnConfigDownloadCompleteDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Uses the same search as the other remove_ methods, keyed on the OnConfigDownloadComplete
        /// slot.
        /// </summary>
        public void remove_OnConfigDownloadComplete(ITaldeTorEvents_OnConfigDownloadCompleteEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnConfigDownloadCompleteDelegate != null) && (eventSinkHelper.m_OnConfigDownloadCompleteDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                // Unadvise gets the cookie recorded for this helper alone; other
                                // helpers' cookies are untouched.
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnPatchDownloadStarted subscription as its own sink and cookie on the shared
        /// connection point.
        /// </summary>
        public void add_OnPatchDownloadStarted(ITaldeTorEvents_OnPatchDownloadStartedEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                // After a full release this test is true again, and Init obtains a fresh
                // connection point from the container, which must still be alive at that time.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnPatchDownloadStartedDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Removes the first OnPatchDownloadStarted helper with an equal delegate, if any.
        /// </summary>
        public void remove_OnPatchDownloadStarted(ITaldeTorEvents_OnPatchDownloadStartedEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            // The null test runs before Equals, so helpers registered for other
                            // event kinds are skipped without a call.
                            if ((eventSinkHelper.m_OnPatchDownloadStartedDelegate != null) && (eventSinkHelper.m_OnPatchDownloadStartedDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Stores the delegate in the OnPatchDownloadComplete slot; everything else matches the
        /// other add_ methods.
        /// </summary>
        public void add_OnPatchDownloadComplete(ITaldeTorEvents_OnPatchDownloadCompleteEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnPatchDownloadCompleteDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Removal for OnPatchDownloadComplete. With several kinds subscribed, the connection point
        /// survives until the overall count reaches one.
        /// </summary>
        public void remove_OnPatchDownloadComplete(ITaldeTorEvents_OnPatchDownloadCompleteEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnPatchDownloadCompleteDelegate != null) && (eventSinkHelper.m_OnPatchDownloadCompleteDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                // Example: with one OnPatchDownloadComplete helper and nothing
                                // else listed, helperNum is 1, so this path releases the
                                // connection point and nulls both fields.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Registers an OnOCUpdateReady handler; the lock and lazy Init behave exactly as in the
        /// other add_ methods.
        /// </summary>
        public void add_OnOCUpdateReady(ITaldeTorEvents_OnOCUpdateReadyEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnOCUpdateReadyDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Looks only at the OnOCUpdateReady slot of each helper when searching for an equal
        /// delegate.
        /// </summary>
        public void remove_OnOCUpdateReady(ITaldeTorEvents_OnOCUpdateReadyEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnOCUpdateReadyDelegate != null) && (eventSinkHelper.m_OnOCUpdateReadyDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnMsiDownloadStarted subscription as a separate advise connection.
        /// </summary>
        public void add_OnMsiDownloadStarted(ITaldeTorEvents_OnMsiDownloadStartedEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnMsiDownloadStartedDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Removes one OnMsiDownloadStarted subscription, unadvising it by the cookie it received
        /// when added.
        /// </summary>
        public void remove_OnMsiDownloadStarted(ITaldeTorEvents_OnMsiDownloadStartedEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnMsiDownloadStartedDelegate != null) && (eventSinkHelper.m_OnMsiDownloadStartedDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnMsiDownloadComplete subscription; its cookie is kept on the helper for the
        /// matching removal.
        /// </summary>
        public void add_OnMsiDownloadComplete(ITaldeTorEvents_OnMsiDownloadCompleteEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnMsiDownloadCompleteDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Removes the first equal OnMsiDownloadComplete delegate and releases the connection point
        /// if that helper was the last one listed.
        /// </summary>
        public void remove_OnMsiDownloadComplete(ITaldeTorEvents_OnMsiDownloadCompleteEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnMsiDownloadCompleteDelegate != null) && (eventSinkHelper.m_OnMsiDownloadCompleteDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnUpdateFailed subscription through the shared, lazily created connection point.
        /// </summary>
        public void add_OnUpdateFailed(ITaldeTorEvents_OnUpdateFailedEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnUpdateFailedDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Searches for OnUpdateFailed helpers only; with no match, the loop runs to helperNum and
        /// exits without changes.
        /// </summary>
        public void remove_OnUpdateFailed(ITaldeTorEvents_OnUpdateFailedEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnUpdateFailedDelegate != null) && (eventSinkHelper.m_OnUpdateFailedDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Adds an OnNoUpdate subscription.
        /// </summary>
        public void add_OnNoUpdate(ITaldeTorEvents_OnNoUpdateEventHandler value)
        {
            lock (this)
            {
                ITaldeTorEvents_SinkHelper eventSinkHelper;
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                eventSinkHelper = new ITaldeTorEvents_SinkHelper();
                int cookie = default(int);
                this.m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_OnNoUpdateDelegate = value;
                this.m_aEventSinkHelpers.Add(eventSinkHelper);
            }
        }
        /// <summary>
        /// Removes an OnNoUpdate subscription, with the same last-helper release as every other
        /// remove_ method.
        /// </summary>
        public void remove_OnNoUpdate(ITaldeTorEvents_OnNoUpdateEventHandler value)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int helperNum = this.m_aEventSinkHelpers.Count;
                    int helperCount = 0;
                    if (0 < helperNum)
                    {
                        do
                        {
                            ITaldeTorEvents_SinkHelper eventSinkHelper = (ITaldeTorEvents_SinkHelper)this.m_aEventSinkHelpers[helperCount];

                            if ((eventSinkHelper.m_OnNoUpdateDelegate != null) && (eventSinkHelper.m_OnNoUpdateDelegate.Equals(value)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(helperCount);
                                this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                                if (helperNum > 1)
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                                break;
                            }
                            // helperCount never exceeds helperNum, because the count was read once
                            // before the loop and no removal happens without a break.
                            helperCount++;
                        } while (helperCount < helperNum);
                    }
                }
            }
        }
        /// <summary>
        /// Only stores a weak reference, and no COM call happens until the first add_. The cast
        /// throws InvalidCastException here if the argument does not implement
        /// IConnectionPointContainer. A null argument passes the cast and fails only later, in
        /// Init.
        /// </summary>
        public ITaldeTorEvents_EventProvider(object ConnectionPointContainer)
        {
            this.m_wkConnectionPointContainer = new System.WeakReference((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)ConnectionPointContainer, false);
        }
        /// <summary>
        /// Runs Finalize directly, then calls SuppressFinalize so the runtime does not run the
        /// finalizer again later. If Finalize throws, SuppressFinalize is skipped and the finalizer
        /// can still run.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
}
