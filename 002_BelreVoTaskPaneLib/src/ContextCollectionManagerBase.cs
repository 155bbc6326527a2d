using BelreVo.Utilities.Office;
using System;
using System.Linq;

namespace BelreVo.TaskPane.Lib
{
    public abstract class ContextCollectionManagerBase : ContextManagerBase
    {
        /// <summary>
        /// Is manager suspended
        /// </summary>
        public override bool IsSuspended
        {
            // Without a monitor, this reports not suspended and ignores the setter.
            get { return SelectionMonitor != null && SelectionMonitor.IsSuspended; }
            set
            {
                if (SelectionMonitor != null)
                {
                    SelectionMonitor.IsSuspended = value;
                }
            }
        }

        /// <summary>
        /// Holds a copy of the args for the selection event handled last
        /// </summary>
        public ActiveObjectsSelectionChangedArgs PreviousSelectionChangedArgs { get; set; }

        /// <summary>
        /// The ActiveObject implementation
        /// </summary>
        protected ActiveObjectMonitorBase SelectionMonitor;

        /// <summary>
        /// Holds a copy of the args for the last selection event triggered (even if filtered)
        /// </summary>
        protected SelectionChangedEventArgs PrevSelectionArgs;

        /// <summary>
        /// This is used when refreshing a query/constraint. When a constraint refresh is requested
        /// we do not query for information on the current selection, we utilize what we captured in
        /// PrevArgs. PrevArgs is only updated when a selection changes to a new object.
        /// </summary>
        protected abstract void SetCurrentQueryAndCurrentSelectionContext(SelectionChangedEventArgs e);

        /// <summary>
        /// Update the query with new information. The selection change event typically stores off information
        /// about the current selection in shared memory for query/constraint manager to grab. Call this in order
        /// to grab the new information about the current selection.
        /// </summary>
        public void RefreshCurrentQuerry()
        {
            // Reuses the last captured args without querying the selection again. It does nothing
            // if no selection has been seen yet.
            if (PrevSelectionArgs != null)
            {
                SetCurrentQueryAndCurrentSelectionContext(PrevSelectionArgs);
            }
        }

        /// <summary>
        /// Calls ActiveObjectMonitor.ForceRefresh(), if a monitor is set.
        /// </summary>
        public override void ForceContextRefresh()
        {
            if (SelectionMonitor != null)
                SelectionMonitor.ForceRefresh();
        }

        /// <summary>
        /// Handle the actual alerting of handlers
        /// </summary>
        /// <param name="activeObjectsSelectionChangedArgs">The active objects selection changed arguments.</param>
        public void OnContextCollectionChanged(ActiveObjectsSelectionChangedArgs activeObjectsSelectionChangedArgs)
        {
            AlertContextCollectionChanged(activeObjectsSelectionChangedArgs);
        }

        /// <summary>
        /// Stores the unfiltered info before alerting, so listeners can read it during the
        /// callback.
        /// </summary>
        protected void OnUnfilteredSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // store off the unfiltered selection info. This doesn't indicate filtering
            // necessarily, it simply indicates that everything passed to that point in the
            // event handler
            UnfilteredCurrentSelectionInfo = e.SelectionInfo;

            // Notify people that something has occurred
            AlertUnfilteredContextChanged(e);
        }

        /// <summary>
        /// Handle the actual alerting of handlers
        /// </summary>
        private void AlertContextCollectionChanged(ActiveObjectsSelectionChangedArgs activeObjectsSelectionChangedArgs)
        {
            // Make a copy of the context handlers that are ContextSelectors, and run through them
            foreach (var ctxHandler in _contextHandlers.OfType<IContextSelector>().ToList())
            {
                // Iterates over a ToList copy, so a handler may add or remove handlers during its
                // callback.
                ctxHandler.HandleSelectionCollectionChanged(this, activeObjectsSelectionChangedArgs);
            }
        }

        /// <summary>
        /// Send the previous selection change args to HandleSelectionCollectionChanged for all objects 
        /// </summary>
        public virtual void AlertContextCollectionSelection()
        {
            if (PreviousSelectionChangedArgs != null)
            {
                AlertContextCollectionChanged(PreviousSelectionChangedArgs);
            }
        }

        /// <summary>
        /// Need to explicitly define this because of a bug in the runtime (or maybe I just dont know how?). If you have an event
        /// handler in a base class, and a derived class is going to override the event handler, you have to create a new event
        /// handler with the new definition, and let the derived class subscribe to it
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="activeObjectsSelectionChangedArgs">The active objects selection changed arguments.</param>
        public void OnContextCollectionChanged(Object sender, ActiveObjectsSelectionChangedArgs activeObjectsSelectionChangedArgs)
        {
            // transform NotInitialized to None
            if (CurrentSelectionContext == ContextSelectionType.NotInitialized)
                CurrentSelectionContext = ContextSelectionType.None;

            // If the number of things in the selection are the same, check each CommonObj against each CommonObj in the prev selection
            // if they all match, we didn't really change
            if (PreviousSelectionChangedArgs != null && activeObjectsSelectionChangedArgs.ActiveObjectsInSelection.Count == PreviousSelectionChangedArgs.ActiveObjectsInSelection.Count)
            {
                // Reached only when the sizes match. A first selection or a size change always
                // goes on to notify.
                bool allMatch = false;
                for (var k = 0; k < activeObjectsSelectionChangedArgs.ActiveObjectsInSelection.Count; k++)
                {
                    if (!activeObjectsSelectionChangedArgs.ActiveObjectsInSelection[k].IsSameAs(PreviousSelectionChangedArgs.ActiveObjectsInSelection[k]))
                    {
                        allMatch = true;
                        break;
                    }
                }
                if (!allMatch)
                    return;
            }

            // everything happens after the PreviousSelectionArgs is updated for cleanliness and no dumb bug crazyness
            PreviousSelectionChangedArgs = activeObjectsSelectionChangedArgs;
            // The previous args are updated before notifying, so handlers that read
            // PreviousSelectionChangedArgs see the new selection.
            OnContextCollectionChanged(activeObjectsSelectionChangedArgs);
        }
    }
}
