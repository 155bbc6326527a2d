/*
 * Turns raw Office selection reports into a filtered list of active objects, and raises a change
 * event only when that list really changes. A subclass calls OnSelectionChanged with each new
 * selection. That call stores the selection, raises UnfilteredSelectionChanged at once, asks
 * GetNewActiveObjects for the current list and compares it item by item with the last accepted
 * list. If the lists differ and ExtraSelectionChangedCheck accepts every item, the new list is
 * kept and SelectionChanged fires. The wrapped OfficeMonitor does the polling, and it also
 * receives the suspend, refresh and dispose calls.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using BelreVo.Interop.CoiDirector;

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Event payload that pairs the filtered active-object list with the raw selection it came
    /// from; both are taken from the monitor's stored state when the event fires.
    /// </summary>
    public class ActiveObjectsSelectionChangedArgs : EventArgs
    {
        public List<IActiveObjectSelection> ActiveObjectsInSelection { get; set; }
        public OfficeSelectionInfoBase OriginalSelection { get; set; }

        public ActiveObjectsSelectionChangedArgs(
            List<IActiveObjectSelection> activeObjects,
            OfficeSelectionInfoBase originalSelection)
        {
            ActiveObjectsInSelection = activeObjects;
            OriginalSelection = originalSelection;
        }
    }

    public abstract class ActiveObjectMonitorBase : IDisposable
    {
        /// <summary>
        /// These are public delegate fields, not events, so a caller can replace the whole handler
        /// list by plain assignment.
        /// </summary>
        public EventHandler<ActiveObjectsSelectionChangedArgs> SelectionChanged;
        public EventHandler<SelectionChangedEventArgs> UnfilteredSelectionChanged; // event to trigger upstream for things that care about "ALL" changed events, not just the particular ActiveObjects
        /// <summary>
        /// The last accepted list. It is replaced only when a change is found and every item passes
        /// ExtraSelectionChangedCheck, which lets ForceRefresh compare its reference to see whether
        /// a refresh produced an event.
        /// </summary>
        protected List<IActiveObjectSelection> _prevActiveObjectsSelections;
        protected OfficeSelectionInfoBase _prevOriginalSelection;

        protected ICoiDirectorInternal _coiDirector;

        protected abstract List<IActiveObjectSelection> GetNewActiveObjects();

        /// <summary>
        /// Veto hook run on each item of a changed list. Returning false for any item discards the
        /// whole change, so the previous list stays and no SelectionChanged fires. The default
        /// accepts every item.
        /// </summary>
        protected virtual bool ExtraSelectionChangedCheck(IActiveObjectSelection activeObjectSelection)
        {
            return true;
        }

        #region Construction and Destruction

        public ActiveObjectMonitorBase(OfficeMonitor officeMonitor, ICoiDirectorInternal coiDirector)
        {
            SelectionMonitor = officeMonitor;
            _coiDirector = coiDirector;
        }

        /// <summary>
        /// Disposes the owned monitor and clears it; IsSuspended and ForceRefresh both read
        /// SelectionMonitor, so this object must not be used after Dispose.
        /// </summary>
        public virtual void Dispose()
        {
            SelectionMonitor.Dispose();
            SelectionMonitor = null;
        }

        #endregion

        /// <summary>
        /// Suspend or Resume the Office Selection Monitor.
        /// </summary>
        public bool IsSuspended
        {
            get { return SelectionMonitor.IsSuspended; }
            set { SelectionMonitor.IsSuspended = value; }
        }

        /// <summary>
        /// Manually trigger a re-query of the current selection.
        /// </summary>
        public void ForceRefresh()
        {
            // Keep the current reference so we can tell whether the monitor's refresh already ran
            // OnSelectionChanged and accepted a new list.
            var oldSelections = _prevActiveObjectsSelections;
            SelectionMonitor.ForceRefresh();
            // A new reference means SelectionChanged already fired during the refresh, so firing
            // again is not needed.
            if (!ReferenceEquals(oldSelections, _prevActiveObjectsSelections))
                return;
            if (_prevActiveObjectsSelections == null)
                return;

            // Otherwise run the comparison again against the last raw selection;
            // GetNewActiveObjects is queried anew, and an event fires only if its result differs
            // from the stored list.
            OnSelectionChanged(_prevOriginalSelection);
        }

        protected OfficeMonitor SelectionMonitor { get; set; }

        public List<IActiveObjectSelection> ActiveObjectsSelection
        {
            get { return _prevActiveObjectsSelections; }
        }

        public OfficeSelectionInfoBase Selection
        {
            get { return _prevOriginalSelection; }
        }

        protected void FireEvent(EventHandler<ActiveObjectsSelectionChangedArgs> handler)
        {
            if (handler != null)
            {
                // The payload is built from the stored fields, so handlers see the list and
                // selection as they stand at firing time.
                handler(this, new ActiveObjectsSelectionChangedArgs(ActiveObjectsSelection, Selection));
            }
        }

        protected void OnSelectionChanged(OfficeSelectionInfoBase info)
        {
            try
            {
                // Stored first, so Selection reflects the newest report even when the filtered
                // list is unchanged or the change is vetoed.
                _prevOriginalSelection = info;
                if (UnfilteredSelectionChanged != null)
                {
                    UnfilteredSelectionChanged(this, new SelectionChangedEventArgs(info));
                }

                var activeObjects = GetNewActiveObjects();

                var detectedChanged = false;
                
                // A missing previous list or a count mismatch counts as a change without scanning
                // items; for example, a previous [A] and a new [A, B] differ by count alone.
                if (_prevActiveObjectsSelections == null || activeObjects == null || activeObjects.Count != _prevActiveObjectsSelections.Count)
                {
                    detectedChanged = true;
                }
                else
                {
                    // yup, so don't get this confused with the == operator
                    for (var i = 0; i < activeObjects.Count; ++i)
                    {
                        // With equal counts, items are compared by position, so a previous [A, B]
                        // and a new [A, C] stop at index 1. Order matters, so [B, A] after [A, B]
                        // is also a change, and a null on either side counts as a change.
                        if (activeObjects[i] == null 
                                || _prevActiveObjectsSelections[i] == null
                                || !(activeObjects[i].IsSameAs(_prevActiveObjectsSelections[i])))
                        {
                            detectedChanged = true;
                            break;
                        }
                    }
                }

                if (detectedChanged)
                {
                    foreach (var activeObject in activeObjects)
                    {
                        // One rejected item aborts the update before the stored list is touched.
                        if (!ExtraSelectionChangedCheck(activeObject))
                        {
                            return;
                        }
                    }

                    // Only reached when every item passed the check.
                    _prevActiveObjectsSelections = activeObjects;
                    FireEvent(SelectionChanged);
                }
            }
            catch (Exception e)
            {
                // Any failure, including one from the subclass or from a handler, is rethrown as a
                // plain Exception. Its message embeds the original exception's text, but the
                // original is not attached as the inner exception.
                throw new Exception("ActiveObjectMonitor Exception : " + e);
            }
        }
    }

    // abusing the NullObject pattern here to -1 as the index,
    // as the place-holder for represent "None" and returning a singleton instance
    public class NullActiveObjectSelection : IActiveObjectSelection
    {
        #region IActiveObjectSelection Implementation

        public string Name
        {
            get { return "NullObject"; }
        }

        public ActiveObjectSelectionType Type
        {
            get { return ActiveObjectSelectionType.None; }
        }

        /// <summary>
        /// Equal to any selection whose Type is None, so two placeholders match each other. The
        /// other selection must not be null, because its Type is read directly.
        /// </summary>
        public bool IsSameAs(IActiveObjectSelection other)
        {
            return other.Type == ActiveObjectSelectionType.None;
        }

        /// <summary>
        /// The placeholder has nothing to draw, so Highlight and UnHighlight do nothing.
        /// </summary>
        public void Highlight(Color color)
        {}

        public void UnHighlight()
        {}

        #endregion

        #region properties not used for highlighting

        /// <summary>
        /// An Index of -1 marks the placeholder, and Left and Top are fixed at zero.
        /// </summary>
        public int Index
        {
            get { return -1; }
        }

        public float Left
        {
            get { return 0; }
        }

        public float Top
        {
            get { return 0; }
        }

        #endregion

        #region IActiveObjectSelection Members


        /// <summary>
        /// Unlike IsSameAs, this always returns false, so it never matches anything, even another
        /// placeholder.
        /// </summary>
        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            return false;
        }

        #endregion
    }


   
}
