/*
 * Carries the COM control's outgoing events to .NET delegates. Each _DWelleDorEvents_SinkHelper
 * implements the event interface and forwards calls to whichever delegate fields it holds.
 * _DWelleDorEvents_EventProvider holds only a weak reference to the control's
 * IConnectionPointContainer and looks up the connection point lazily on the first add_* call. Each
 * add_* then advises one new sink helper that carries that handler and its cookie. Each remove_*
 * unadvises the first matching helper, and when the last helper goes it releases the connection
 * point and drops the list, so the next add_* runs Init again. Every add and remove runs under a
 * lock on the provider instance.
 */
namespace BelreVo.Interop.WelleDor
{
    using BelreVo.Interop.WelleDor;
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// Hidden from type-library browsers and given no class interface, so COM sees this object only
    /// through _DWelleDorEvents. In practice add_* fills exactly one delegate per helper, so each
    /// helper forwards one kind of event and its other methods do nothing.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _DWelleDorEvents_SinkHelper : _DWelleDorEvents
    {
        /// <summary>
        /// The cookie returned by Advise for this helper; remove_* hands it to Unadvise to
        /// disconnect this one helper alone.
        /// </summary>
        public int m_dwCookie;
        
        public _DWelleDorEvents_ChartEventEventHandler m_ChartEventDelegate;
        
        public _DWelleDorEvents_ClickEventHandler m_ClickDelegate;
        
        public _DWelleDorEvents_DblClickEventHandler m_DblClickDelegate;
        
        public _DWelleDorEvents_KeyDownEventHandler m_KeyDownDelegate;
        
        public _DWelleDorEvents_KeyPressEventHandler m_KeyPressDelegate;
        
        public _DWelleDorEvents_KeyUpEventHandler m_KeyUpDelegate;
        
        public _DWelleDorEvents_MouseDownEventHandler m_MouseDownDelegate;
        
        public _DWelleDorEvents_MouseUpEventHandler m_MouseUpDelegate;
        
        /// <summary>
        /// Forwards the four ChartEvent arguments in the same order and ignores the call if no
        /// ChartEvent handler is stored in this helper.
        /// </summary>
        public void ChartEvent(string a, int b, int c, object d)
        {
            if ((m_ChartEventDelegate != null))
            {
                m_ChartEventDelegate(a, b, c, d);
            }
        }
        
        public void Click()
        {
            if ((m_ClickDelegate != null))
            {
                m_ClickDelegate();
            }
        }
        
        public void DblClick()
        {
            if ((m_DblClickDelegate != null))
            {
                m_DblClickDelegate();
            }
        }
        
        /// <summary>
        /// The key code is passed by ref, so a change the handler makes to it is written back
        /// through the ref parameter to the caller. KeyPress and KeyUp below do the same.
        /// </summary>
        public void KeyDown(ref short a, short b)
        {
            if ((m_KeyDownDelegate != null))
            {
                m_KeyDownDelegate(ref a, b);
            }
        }
        
        public void KeyPress(ref short a)
        {
            if ((m_KeyPressDelegate != null))
            {
                m_KeyPressDelegate(ref a);
            }
        }
        
        public void KeyUp(ref short a, short b)
        {
            if ((m_KeyUpDelegate != null))
            {
                m_KeyUpDelegate(ref a, b);
            }
        }
        
        /// <summary>
        /// Forwards button, shift state and coordinates unchanged, in the order received; MouseUp
        /// works the same way.
        /// </summary>
        public void MouseDown(short a, short b, int c, int d)
        {
            if ((m_MouseDownDelegate != null))
            {
                m_MouseDownDelegate(a, b, c, d);
            }
        }
        
        public void MouseUp(short a, short b, int c, int d)
        {
            if ((m_MouseUpDelegate != null))
            {
                m_MouseUpDelegate(a, b, c, d);
            }
        }
        
        /// <summary>
        /// Internal, so only this assembly creates helpers. A new helper has no handler and cookie
        /// 0 until add_* assigns the cookie and one delegate.
        /// </summary>
        internal _DWelleDorEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ChartEventDelegate = null;
            this.m_ClickDelegate = null;
            this.m_DblClickDelegate = null;
            this.m_KeyDownDelegate = null;
            this.m_KeyPressDelegate = null;
            this.m_KeyUpDelegate = null;
            this.m_MouseDownDelegate = null;
            this.m_MouseUpDelegate = null;
        }
    }
    
    internal sealed partial class _DWelleDorEvents_EventProvider : _DWelleDorEvents_Event, IDisposable
    {
        
        /// IConnectionPointContainer
        private System.WeakReference m_wkConnectionPointContainer;
        
        /// ArrayList of EventSink helper class
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Null both before the first add_* and after the last handler is removed; add_* checks it
        /// for null to decide whether to run Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Looks up the connection point through the container held by the weak reference, so the
        /// container must still be reachable when the first handler is added. Init also replaces
        /// the sink list with a new empty one, so it may only run while no sinks are connected.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            // These sixteen bytes form the GUID passed to FindConnectionPoint to choose which
            // connection point of the container to use.
            System.Guid tmpGuid = new System.Guid(new byte[] {
                        100,
                        147,
                        117,
                        18,
                        184,
                        198,
                        210,
                        17,
                        151,
                        99,
                        0,
                        128,
                        199,
                        237,
                        16,
                        218});
            ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer) (this.m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref tmpGuid, out tempConnectionPoint);
            this.m_ConnectionPoint = ((System.Runtime.InteropServices.ComTypes.IConnectionPoint) (tempConnectionPoint));
            // The list is created here rather than in the constructor, so a remove_* call made
            // before any add_* sees null and does nothing.
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// Each call advises a new helper, so adding the same handler twice connects it twice and
        /// it then runs twice per event. The helper joins the list only after Advise returns; if
        /// Advise throws, the finally block still releases the lock and nothing is recorded.
        /// </summary>
        public void add_ChartEvent(_DWelleDorEvents_ChartEventEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                // Passing lockTaken by ref lets the finally block release the monitor only if it
                // was actually entered.
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_ChartEventDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Removes only the first helper whose ChartEvent delegate equals the handler, so a handler
        /// added twice needs two removals. Delegate equality compares target and method, so a new
        /// delegate built from the same method and object still matches.
        /// </summary>
        public void remove_ChartEvent(_DWelleDorEvents_ChartEventEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    // The count is read before RemoveAt and covers helpers of every event kind.
                    // For example, with three helpers connected, removing one gives cnt 3, the
                    // loop breaks, and the connection point is kept. With one helper, cnt is 1, so
                    // the connection point is released.
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_ChartEventDelegate != null) 
                                    && tmp.m_ChartEventDelegate.Equals(handler)))
                        {
                            // Breaking right after RemoveAt means the shifted indexes are never
                            // visited, so removing during the loop skips nothing.
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            // Releases this provider's hold on the connection point's runtime
                            // wrapper; the null assignments that follow make the next add_* look
                            // it up again through Init.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same lazy setup and one-helper-per-handler advise as add_ChartEvent, with the handler
        /// stored in m_ClickDelegate.
        /// </summary>
        public void add_Click(_DWelleDorEvents_ClickEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_ClickDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Matches only on m_ClickDelegate, so a Click handler never removes a helper created for
        /// another event, even if the delegates are equal.
        /// </summary>
        public void remove_Click(_DWelleDorEvents_ClickEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_ClickDelegate != null) 
                                    && tmp.m_ClickDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Advises a new helper carrying the handler in m_DblClickDelegate, creating the connection
        /// point first if no handler of any kind is connected.
        /// </summary>
        public void add_DblClick(_DWelleDorEvents_DblClickEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_DblClickDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Removes one DblClick helper; the connection point is released only if that helper was
        /// the last one of any kind.
        /// </summary>
        public void remove_DblClick(_DWelleDorEvents_DblClickEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_DblClickDelegate != null) 
                                    && tmp.m_DblClickDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Advises one helper per KeyDown handler; the ref key code reaches the handler through
        /// that helper.
        /// </summary>
        public void add_KeyDown(_DWelleDorEvents_KeyDownEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_KeyDownDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Searches the shared list in insertion order, so the earliest matching KeyDown
        /// registration is the one removed.
        /// </summary>
        public void remove_KeyDown(_DWelleDorEvents_KeyDownEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_KeyDownDelegate != null) 
                                    && tmp.m_KeyDownDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same pattern as the other add_* methods, with the handler stored in m_KeyPressDelegate.
        /// </summary>
        public void add_KeyPress(_DWelleDorEvents_KeyPressEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_KeyPressDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Leaves the list untouched if no helper holds an equal KeyPress delegate, and does
        /// nothing when the list is null.
        /// </summary>
        public void remove_KeyPress(_DWelleDorEvents_KeyPressEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_KeyPressDelegate != null) 
                                    && tmp.m_KeyPressDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Advises one helper for the KeyUp handler, after running Init if the connection point is
        /// currently null.
        /// </summary>
        public void add_KeyUp(_DWelleDorEvents_KeyUpEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_KeyUpDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Removes the first equal KeyUp registration and unadvises it by its own cookie, leaving
        /// other helpers connected.
        /// </summary>
        public void remove_KeyUp(_DWelleDorEvents_KeyUpEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_KeyUpDelegate != null) 
                                    && tmp.m_KeyUpDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Creates the connection point if needed, then advises a new helper that forwards only
        /// MouseDown.
        /// </summary>
        public void add_MouseDown(_DWelleDorEvents_MouseDownEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_MouseDownDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Removes one MouseDown helper; if it was the only helper of any kind, the list and
        /// connection point are dropped together.
        /// </summary>
        public void remove_MouseDown(_DWelleDorEvents_MouseDownEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_MouseDownDelegate != null) 
                                    && tmp.m_MouseDownDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same pattern as the other add_* methods, storing the handler in m_MouseUpDelegate.
        /// </summary>
        public void add_MouseUp(_DWelleDorEvents_MouseUpEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                _DWelleDorEvents_SinkHelper tmp = new _DWelleDorEvents_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(((object) (tmp)), out cookie);
                tmp.m_dwCookie = cookie;
                tmp.m_MouseUpDelegate = handler;
                this.m_aEventSinkHelpers.Add(((object) (tmp)));
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Removes one MouseUp registration; as in every remove_* method, the count taken before
        /// removal decides whether the connection point is kept.
        /// </summary>
        public void remove_MouseUp(_DWelleDorEvents_MouseUpEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    int cnt = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < cnt); index = (index + 1))
                    {
                        _DWelleDorEvents_SinkHelper tmp = ((_DWelleDorEvents_SinkHelper) (this.m_aEventSinkHelpers[index]));
                        if (((tmp.m_MouseUpDelegate != null) 
                                    && tmp.m_MouseUpDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(index);
                            this.m_ConnectionPoint.Unadvise(tmp.m_dwCookie);
                            if ((cnt > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Casting the container to IConnectionPointContainer throws if it does not support that
        /// interface. The weak reference with resurrection tracking off keeps the provider from
        /// holding the control alive.
        /// </summary>
        public _DWelleDorEvents_EventProvider(object container)
        {
            this.m_wkConnectionPointContainer = new System.WeakReference(((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer) (container)), false);
        }
        
        /// <summary>
        /// Runs the instance's Finalize through reflection, found as a non-public instance method
        /// on System.Object, which invokes this type's override, and then suppresses finalization
        /// so the runtime does not run it a second time.
        /// </summary>
        public void Dispose()
        {
            typeof(object).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            System.GC.SuppressFinalize(this);
        }
    }
}
