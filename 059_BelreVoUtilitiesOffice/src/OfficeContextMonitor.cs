/*
 * Supplies the shared polling body for selection monitors. Each OfficeMonitor poll first checks
 * that the Office application is still valid and stops polling if it is not. Otherwise it hands
 * off to the derived CheckForChangeInSelection. The buffer properties clamp their values to at
 * least 1 and reset the matching delay counter, and FireEvent raises a selection event with this
 * monitor as sender.
 */
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Base class for monitoring/receiving events from the active Office app.
    /// Derived classes still need to handle when those events should be fired.
    /// </summary>
    public abstract class OfficeContextMonitor : OfficeMonitor
    {
        protected int _selectionChangedBuffer = 1;
        protected int _selChangeDelay;
        protected int _selectionChangedDelay = 1;
        protected int _selectionContentsChangedBuffer = 1;
        protected int _selectionContentsChangedDelay = 1;

        protected abstract OfficeApplication OfficeApp { get; }
        protected abstract void CheckForChangeInSelection();

        public virtual int SelectionChangedBuffer
        {
            get
            {
                return _selectionChangedBuffer;
            }
            set
            {
                // Values below 1 become 1, so setting 0 or -5 stores 1. Setting 3 stores 3 and
                // also resets _selectionChangedDelay to 3.
                _selectionChangedBuffer = (value < 1) ? 1 : value;
                _selectionChangedDelay = _selectionChangedBuffer;
            }
        }

        public virtual int SelectionContentsChangedBuffer
        {
            get
            {
                return _selectionContentsChangedBuffer;
            }
            set
            {
                _selectionContentsChangedBuffer = (value < 1) ? 1 : value;
                _selectionContentsChangedDelay = _selectionContentsChangedBuffer;
            }
        }

        protected override void OnDispose()
        {
        }

        protected override int PollFrequency
        {
            // This class only reads _selChangeDelay and never assigns it.
            get { return _selChangeDelay; }
        }

        protected override void OnPollCallback()
        {
            try
            {
                // Once the application is no longer valid, polling stops and the selection check
                // for this tick is skipped.
                if (!OfficeApp.AppIsValid())
                {
                    StopPolling();
                    return;
                }
                CheckForChangeInSelection();
            }
            catch (Exception ex)
            {
                // Exceptions from the validity check or the derived check are logged rather than
                // rethrown, so they do not escape the poll callback.
                OfficeLogger.Error(ex);
            }
        }

        protected virtual void FireEvent(EventHandler<SelectionChangedEventArgs> handler, OfficeSelectionInfoBase selection)
        {
            if (handler != null)
                handler.Invoke(this, new SelectionChangedEventArgs(selection));
        }
    }
}
