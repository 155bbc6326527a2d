using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.Containers;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{

    /// <summary>
    /// Monitors pane visibility and provides this information to interested parties.
    /// </summary>
    public class OutlookWindowTracker
    {
        /// <summary>
        /// Arguments for a window closure.
        /// </summary>
        public class ClosureEventArgs : EventArgs
        {
            /// <summary>
            /// Handle to the window that just closed.
            /// </summary>
            public IntPtr Handle { get; private set; }

            /// <summary>
            /// Constructor.
            /// </summary>
            /// <param name="handle">Window handle.</param>
            public ClosureEventArgs(IntPtr handle)
            {
                this.Handle = handle;
            }
        }

        private readonly ISet<IntPtr> _handles;
        private Timer _windowClosurePollTimer;

        /// <summary>
        /// Constructor.
        /// </summary>
        public OutlookWindowTracker()
        {
            this._handles = new HashSet<IntPtr>();
            this._windowClosurePollTimer = null;
        }

        /// <summary>
        /// Raise a <see cref="ClosureDetected"/> event notification.
        /// </summary>
        /// <param name="args">Window closure arguments.</param>
        private void OnClosureDetected(ClosureEventArgs args)
        {
            if (this.ClosureDetected != null)
            {
                this.ClosureDetected(this, args);
            }
        }

        /// <summary>
        /// Performs the actual window closure check.
        /// </summary>
        private void DoCheckForWindowClosure()
        {
            try
            {
                // The timer can still fire after the last handle was removed; the timer stops and
                // is cleared here so Register can create a new one.
                if (this._handles.Count <= 0)
                {
                    //This can happen when there's a lag after turning off a pane.
                    //Essentially, the window closure handler is still calling the function
                    //while it was already shut off.
                    this._windowClosurePollTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    this._windowClosurePollTimer.Dispose();
                    this._windowClosurePollTimer = null;
                    return;
                }

                IList<IntPtr> deadHandles = null;

                // Dead handles are collected first because DeRegister changes _handles, which
                // cannot happen while it is being enumerated.
                foreach (IntPtr handle in this._handles)
                {
                    // A handle that still exists but is hidden counts as closed too.
                    if (!WinApi.IsWindow(handle) || !WinApi.IsWindowVisible(handle))
                    {
                        if (deadHandles == null)
                        {
                            deadHandles = new List<IntPtr>();
                        }

                        deadHandles.Add(handle);
                    }
                }

                if (deadHandles == null)
                {
                    return;
                }

                // DeRegister may dispose the timer while this runs; that is fine because this pass
                // was already posted to the UI thread.
                foreach (IntPtr deadHandle in deadHandles)
                {
                    //Stop attempting to track the window that just got closed once we do detect its doom
                    DeRegister(deadHandle);
                    OnClosureDetected(new ClosureEventArgs(deadHandle));
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Timer action to periodically check if a window (identified via its handle) still exists or has been closed.
        /// 
        /// The periodic nature is due how an MFC browser control within the pane tends spawn an un-parented window
        /// that actually hosts the panel we're interested in.
        /// </summary>
        /// <param name="state">Unused.</param>
        private void CheckForWindowClosure(object state)
        {
            //Marshal the call to the UI thread as UI object re-parenting is occurring below and we don't know the calling thread
            //to determine if the UI object interrogations therein are thread-safe.
            try
            {
                // Runs every 125 ms on a thread-pool thread; the check itself is posted to the UI
                // thread so _handles is only read there.
                MainThread.Post(obj => DoCheckForWindowClosure(), null);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Determines if the specified handle is being actively monitored for visibility status.
        /// </summary>
        /// <param name="handle">Window handle.</param>
        /// <returns>true if the window handle is being monitored, false otherwise.</returns>        
        public bool IsTracking(IntPtr handle)
        {
            return this._handles.Contains(handle);
        }

        /// <summary>
        /// Ceases monitoring the visibility status of the specified window handle.
        /// </summary>
        /// <param name="handle">Window handle.</param>
        public void DeRegister(IntPtr handle)
        {
            _handles.Remove(handle);
            // The timer runs only while two or more handles are tracked; dropping below two stops
            // polling, matching the start rule in Register.
            if ((_windowClosurePollTimer == null) || (_handles.Count >= 2))
            {
                return;
            }

            _windowClosurePollTimer.Change(Timeout.Infinite, Timeout.Infinite);
            _windowClosurePollTimer.Dispose();
            _windowClosurePollTimer = null;
        }

        /// <summary>
        /// Tracks the visibility status for the specified window handle.
        /// </summary>
        /// <param name="handle">Window handle.</param>
        public void Register(IntPtr handle)
        {
            if (this._handles.Contains(handle))
            {
                //handle is already being monitored.
                return;
            }

            this._handles.Add(handle);

            // Polling starts with the second handle, so a single tracked window is never polled
            // for closure.
            if ((this._handles.Count > 1) && (this._windowClosurePollTimer == null))
            {
                // First check after 125 ms, then every 125 ms until stopped.
                this._windowClosurePollTimer = new Timer(this.CheckForWindowClosure, null, 125, 125);
            }
        }

        /// <summary>
        /// Raised when one or more panes disappears.
        /// </summary>
        public event EventHandler<ClosureEventArgs> ClosureDetected;
    }


    /// <summary>
    /// A stack-like container structure where each neighboring entry is unique.
    /// </summary>
    /// <typeparam name="T">Type of entry.</typeparam>
    public class BounceBackStack<T>
    {
        private Stack<T> _stack;

        /// <summary>
        /// Indicates whether the stack is empty or not.
        /// </summary>
        public bool IsEmpty => _stack.Count <= 0;

        /// <summary>
        /// Number of entries in the stack.
        /// </summary>
        public int Count => _stack.Count;

        /// <summary>
        /// Constructor.
        /// </summary>
        public BounceBackStack()
        {
            this._stack = new Stack<T>();
        }

        /// <summary>
        /// Add an item to the stack such that neighboring entries are different.
        /// 
        /// If a matching entry is located deeper in the stack, it is removed from its old position
        /// and the item is placed on top. If the item is already on top, nothing changes.
        /// </summary>
        /// <param name="element">Item to add.</param>
        public void Push(T element)
        {
            bool okayToPush = false;
            // Contains and Equals use default equality for T; for IntPtr this compares handle
            // values.
            if (!_stack.Contains(element))
            {
                okayToPush = true;
            }
            else if (!element.Equals(_stack.Peek()))
            {
                // Rebuilds the stack without the element, keeping the others in order; for stack
                // [A,B,C] with C on top, pushing A gives [B,C,A].
                var safeStack = new Stack<T>(_stack.Count);
                var temp = _stack.ToArray();
                // ToArray returns top first, so walking it backwards pushes the bottom entries
                // first and keeps the original order.
                for (var index = temp.Length - 1; index >= 0; index--)
                {
                    if (!element.Equals(temp[index]))
                    { 
                        safeStack.Push(temp[index]);
                    }
                }
                _stack = safeStack;
                okayToPush = true;
            }

            if (okayToPush)
            {
                this._stack.Push(element);
            }
        }

        /// <summary>
        /// Returns but does not remove the last item from the stack.
        /// </summary>
        public T Peek()
        {
            // Throws InvalidOperationException when empty; callers check IsEmpty first.
            return this._stack.Peek();
        }

        /// <summary>
        /// Removes and returns the last item from the stack.
        /// </summary>
        /// <returns>The last item.</returns>
        public T Pop()
        {
            return this._stack.Pop();
        }
    }

    /// <summary>
    /// A convenience object for ensuring Outlook panes only remain visible in the current window.
    /// </summary>
    public class OutlookPaneRelocator
    {
        private readonly BounceBackStack<IntPtr> _bounceBackStack;
        private readonly Func<ContainerBase> _fetchContainerFunc;
        private readonly Action<IntPtr> _relocatePaneAction;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="fetchContainerFunc">Function that retrieves a valid <see cref="ContainerBase"/> instance.</param>
        /// <param name="relocatePaneAction">Action invoked when a pane visibility matches its desired state but needs to be relocated to the current window.</param>
        public OutlookPaneRelocator(Func<ContainerBase> fetchContainerFunc, Action<IntPtr> relocatePaneAction)
        {
            this._fetchContainerFunc = fetchContainerFunc;
            this._relocatePaneAction = relocatePaneAction;
            this._bounceBackStack = new BounceBackStack<IntPtr>();
        }

        /// <summary>
        /// Called when we receive notification of visibility change for the monitored pane.
        /// </summary>
        /// <param name="handle">Pane handle.</param>
        /// <param name="paneIsVisible">Indicates whether the pane is visible or not. True if visible, false otherwise.</param>
        public void VisibilityChange(IntPtr handle, bool paneIsVisible)
        {
            if (paneIsVisible)
            {
                // Each newly visible window goes on top, so the top is the most recently shown
                // one.
                this._bounceBackStack.Push(handle);
            }
            else
            {
                if (!this._bounceBackStack.IsEmpty)
                {
                    // Deferred to application idle so the active window has settled before the
                    // check runs.
                    SidebarUtilities.InvokeOnDispatcher(this.CheckForBounceBack, DispatcherPriority.ApplicationIdle);
                }
            }
        }

        /// <summary>
        /// Checks if a previously visible pane has been closed and should be brought back to view on the current window (one that's being interacted with).
        /// </summary>
        private void CheckForBounceBack()
        {
            try
            {
                if (this._bounceBackStack.IsEmpty)
                {
                    return;
                }

                // Only a CustomTaskPaneContainer exposes the active window handle; other
                // containers skip relocation.
                var customContainer = _fetchContainerFunc() as CustomTaskPaneContainer;
                if (customContainer == null)
                {
                    return;
                }

                IntPtr activeHandle = customContainer.ActiveWindowHandle;
                if (WinApi.IsWindowVisible(activeHandle))
                {
                    // The pane was probably closed because the handle associated with its window became invalid.
                    // At this point, we believe we still have a valid active handle associated with the top of the
                    // stack. This could arise in response to a closure from a pane that previously had the top-of stack
                    // and the two handles are the same. In this case, we clean up the stack overly aggressively as there is
                    // no guarantee that the handle at the top of the stack is associated with a (recently) open pane.
                    // If we encounter such a pane, the loop below will eventually clean them up.
                    // regardless, the handle at the top of the bouncing stack is now identified as actively visible so
                    // it's no longer in jeopardy of being closed.

                    if (!customContainer.Visible && (activeHandle == this._bounceBackStack.Peek()))
                    {
                        this._bounceBackStack.Pop();
                    }

                    // Nothing else to do.
                    return;
                }

                // It is possible that the active handle (window) differs from the window where the closure occurred.
                // We check if the top of the stack is alive. The fundamental assumption here is that the active
                // handle could be a floating window managed by the task pane host as opposed to a foreground
                // window like the excel or outlook window.
                while (!this._bounceBackStack.IsEmpty)
                {
                    activeHandle = this._bounceBackStack.Peek();
                    // Minimized windows are also discarded, so a pane is never moved into an
                    // iconic window.
                    if (!WinApi.IsWindow(activeHandle) || !WinApi.IsWindowVisible(activeHandle) || WinApi.IsIconic(activeHandle))
                    {
                        //The pane `activeHandle` references (actually just referenced since technically not an ambiguous handle) has been closed,
                        //but the stack entry never got updated.
                        this._bounceBackStack.Pop();

                        // Continue the loop.
                        continue;
                    }

                    // found a window to bounce back to, break out of the loop.
                    break;
                }

                // If the loop emptied the stack, no live window remains and the pane is left
                // closed.
                if (!_bounceBackStack.IsEmpty)
                {
                    // activeHandle now holds the top live entry found by the loop; relocation is
                    // deferred again to idle time.
                    SidebarUtilities.InvokeOnDispatcher(() => this._relocatePaneAction(activeHandle), DispatcherPriority.ApplicationIdle);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
    }
}
