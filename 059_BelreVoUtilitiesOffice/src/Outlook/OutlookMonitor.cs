/*
 * Watches one Outlook instance and raises three events: PreviewerWindowChanged when the attachment
 * previewer inside the parent window appears, disappears or is replaced; SelectionStateChanged
 * when an attached selection source reports a modified state; and SelectionChanged when no
 * selection source is set and the first item selected in the explorer changes. The polling
 * callback and the explorer selection notification from OutlookApplication both end in
 * CheckForChanges, which compares what it sees now with fields that hold the last reported state.
 * No event can fire until ParentWindowRef or SelectionSource is set. ResetSelection and the
 * explorer notification share _updateSelection and _selectionIgnoreTicks to force or delay the
 * next selection report.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.OfficeCppUtilities;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Class that represents the monitor instance the handles all polling calls and event notification
    /// </summary>
    public class OutlookMonitor : OfficeMonitor
    {
        public event System.EventHandler<SelectionChangedEventArgs> SelectionChanged;
        public event System.EventHandler<System.EventArgs> SelectionStateChanged;
        public event System.EventHandler<OutlookWindowReplacedEventArgs> PreviewerWindowChanged;

        private OutlookApplication _outlookInterface;
        private OutlookWindowRef _parentWindowRef;
        private ISelectionSource _selectionSource;
        /// <summary>
        /// Number of checks still to skip before the selection is looked at; ResetSelection sets it
        /// and CheckForChanges counts it down.
        /// </summary>
        private int _selectionIgnoreTicks;
        /// <summary>
        /// Set by the explorer notification and by ResetSelection, and cleared once the explorer
        /// branch of CheckForChanges reads the selection, so the explorer path only queries Outlook
        /// after a reported change.
        /// </summary>
        private bool _updateSelection;
        /// <summary>
        /// Last selection passed to SelectionChanged; null forces the next computed selection to be
        /// reported.
        /// </summary>
        private OfficeSelectionInfoBase _prevSelection;
        /// <summary>
        /// Explorer COM object obtained lazily in GetSelection from the parent window handle and
        /// released in OnDispose.
        /// </summary>
        private object _oomUserInterface;
        /// <summary>
        /// Previewer window last reported through PreviewerWindowChanged, or null if none was
        /// visible.
        /// </summary>
        private OutlookWindowRef _lastKnownAttachmentPreviewerWindow;

        /// <summary>
        /// Get or Set the parent window of this Outlook Instance
        /// </summary>
        /// <remarks>
        /// Set once, and only once.
        /// </remarks>
        public OutlookWindowRef ParentWindowRef
        {
            get { return _parentWindowRef; }

            set
            {
                // Only replacing a non-null value with another non-null value throws; clearing to
                // null and then setting again is allowed, and GetSelection itself clears this
                // field.
                if (_parentWindowRef != null && value != null)
                    throw new ArgumentException("Parent window handle has already been set");

                _parentWindowRef = value;
            }
        }

        /// <summary>
        /// Get or Set the selection source
        /// </summary>
        /// <remarks>
        /// Set once, and only once.
        /// </remarks>
        public ISelectionSource SelectionSource
        {
            get { return _selectionSource; }

            set
            {
                // Same rule as ParentWindowRef: it may be cleared and set again, but not
                // overwritten while set.
                if (_selectionSource != null && value != null)
                    throw new ArgumentException("Selection source has already been set");

                _selectionSource = value;
            }
        }

        /// <summary>
        /// Gets the frequency in which we want to perform the poll
        /// </summary>
        protected override int PollFrequency
        {
            get { return SelectionChangeDelayInMilliseconds; }
        }

        /// <summary>
        /// Gets a boolean indicator should the poll thread run as opposed to idle?
        /// </summary>
        protected override bool HaveEventListeners
        {
            // True while any of the three events has at least one subscriber.
            get { return SelectionChanged != null || SelectionStateChanged != null || PreviewerWindowChanged != null; }
        }

        /// <summary>
        /// Checks Outlook for changes on each poll
        /// </summary>
        protected override void OnPollCallback()
        {
            try
            {
                // Every exception is caught and logged here, so none leaves the poll callback.
                CheckForChanges();
            }
            catch (Exception x)
            {
                OfficeLogger.Error(x);
            }
        }

        /// <summary>
        /// The proper dispose implementation
        /// </summary>
        protected override void OnDispose()
        {
            // free references to our COM objects
            PreviewerWindowChanged = null;
            // Dropping all subscribers makes HaveEventListeners return false.
            SelectionStateChanged = null;
            SelectionChanged = null;

            if (_oomUserInterface != null)
            {
                // Detaching the handler, switching explorer notifications off and releasing the
                // COM object happen only when an explorer was acquired by GetSelection.
                _outlookInterface.ExplorerSelectionChanged -= ExplorerSelectionChanged;
                if (_outlookInterface.IsNotifyEnabled(OutlookApplication.OutlookApplicationEvent.ExplorerEvents))
                    _outlookInterface.SetNotify(OutlookApplication.OutlookApplicationEvent.ExplorerEvents, false);

                OfficeApplication.ReleaseComObject(_oomUserInterface);
                _oomUserInterface = null;
            }

            _outlookInterface = null;
        }

        /// <summary>
        /// Standard initialization
        /// </summary>
        /// <param name="outlookInterface">Outlook instance reference</param>
        public OutlookMonitor(OutlookApplication outlookInterface)
        {
            if (outlookInterface == null)
                throw new ArgumentNullException(nameof(outlookInterface), @"OutlookMonitor must be initialized with a valid application reference.");

            _parentWindowRef = null;

            _outlookInterface = outlookInterface;
            // The handler is attached and explorer notifications are enabled before polling
            // starts, so changes reported by Outlook are seen from the first poll on.
            _outlookInterface.ExplorerSelectionChanged += ExplorerSelectionChanged;
            if (!_outlookInterface.IsNotifyEnabled(OutlookApplication.OutlookApplicationEvent.ExplorerEvents))
                _outlookInterface.SetNotify(OutlookApplication.OutlookApplicationEvent.ExplorerEvents, true);

            _selectionIgnoreTicks = 0;
            _updateSelection = false;
            // start polling to check for changes
            StartPolling();
        }

        private void ExplorerSelectionChanged(object sender, OutlookExplorerSelectionChangedArgs ExplorerSelectionChangedArgs)
        {
            _updateSelection = true;
            // Besides setting the flag, the change is processed at once instead of waiting for the
            // next poll.
            CheckForChanges();
        }

        private void FireEvent(System.EventHandler<SelectionChangedEventArgs> handler, OfficeSelectionInfoBase selection)
        {
            handler?.Invoke(this, new SelectionChangedEventArgs(selection));
        }

        private void FireEvent(System.EventHandler<OutlookWindowReplacedEventArgs> handler, OutlookWindowRef windowRef)
        {
            handler?.Invoke(this, new OutlookWindowReplacedEventArgs(windowRef));
        }

        private void FireEvent(System.EventHandler<System.EventArgs> handler)
        {
            handler?.Invoke(this, System.EventArgs.Empty);
        }

        private OfficeSelectionInfoBase GetSelection()
        {
            OfficeSelectionInfoBase selection = null;
            // The explorer is looked up only once, while the parent window is visible; if the
            // lookup fails, or the window is not an explorer, the parent reference is cleared and
            // later checks stop looking at it.
            if (_parentWindowRef != null && WinApi.IsWindowVisible(_parentWindowRef.Handle) && _oomUserInterface == null)
            {
                if (_parentWindowRef.Type == OutlookHandleType.ExplorerWindow)
                    _oomUserInterface = _outlookInterface.GetExplorerFromWindowHandle(_parentWindowRef.Handle);

                if (_oomUserInterface == null)
                    _parentWindowRef = null;
            }

            object outlookItem = null;
            string containerID = null;
            if (_parentWindowRef != null && WinApi.IsWindowVisible(_parentWindowRef.Handle))
            {
                try
                {
                    switch (_parentWindowRef.Type)
                    {
                        case OutlookHandleType.ExplorerWindow:
                            if (_oomUserInterface is Microsoft.Office.Interop.Outlook.Explorer selectExplorer)
                            {
                                var sel = selectExplorer.Selection;
                                // Outlook collections are 1-based, so index 1 is the first
                                // selected item; only this item is reported, together with the
                                // EntryID of the current folder.
                                if (sel != null && sel.Count > 0)
                                {
                                    containerID = selectExplorer.CurrentFolder.EntryID;
                                    outlookItem = sel[1];
                                    OfficeApplication.ReleaseComObject(sel);
                                }
                            }
                            break;

                        default:
                            break;
                    }
                }
                catch (COMException ex)
                {
                    // A COM failure while reading the selection is logged and leaves outlookItem
                    // null, so the method returns NoSelection.
                    OfficeLogger.Info(ex);
                }
            }

            if (outlookItem != null)
            {
                if (outlookItem is Microsoft.Office.Interop.Outlook.AppointmentItem)
                {
                    selection = new OutlookSelectionInfoAppointment(_parentWindowRef, containerID, outlookItem as Microsoft.Office.Interop.Outlook.AppointmentItem);
                }
                else if (outlookItem is Microsoft.Office.Interop.Outlook.MailItem)
                {
                    selection = new OutlookSelectionInfoMail(_parentWindowRef, outlookItem as Microsoft.Office.Interop.Outlook.MailItem);
                }
                else if (outlookItem is Microsoft.Office.Interop.Outlook.MeetingItem)
                {
                    try
                    {
                        // A meeting request is reported as the appointment it belongs to, so it is
                        // compared like an appointment selection.
                        selection = new OutlookSelectionInfoAppointment(_parentWindowRef, containerID, (outlookItem as Microsoft.Office.Interop.Outlook.MeetingItem).GetAssociatedAppointment(false));
                    }
                    catch (COMException ex)
                    {
                        OfficeLogger.Error(ex);
                    }
                }
                else
                {
                    selection = new OutlookSelectionInfoOther(_parentWindowRef, outlookItem);
                }

                OfficeApplication.ReleaseComObject(outlookItem);
            }

            // The shared NoSelection instance stands for an empty or unreadable selection, so
            // callers never get null.
            return selection ?? NoSelection;
        }

        private void CheckForChanges()
        {
            if (_parentWindowRef != null && PreviewerWindowChanged != null)
            {
                var fireEvent = false;

                var currentAttachmentPreviewerWindow = OutlookWindowDetector.GetAttachmentPreviewerWindow(_parentWindowRef.Handle);
                // A previewer window that exists but is hidden counts as no previewer.
                if (currentAttachmentPreviewerWindow != null && !WinApi.IsWindowVisible(currentAttachmentPreviewerWindow.Handle))
                    currentAttachmentPreviewerWindow = null;

                if (_lastKnownAttachmentPreviewerWindow != null)
                {
                    // Example: last known handle A and current B gives an event with B; last A and
                    // current null gives an event with null; last null and current null fires
                    // nothing.
                    if (currentAttachmentPreviewerWindow == null || _lastKnownAttachmentPreviewerWindow.Handle != currentAttachmentPreviewerWindow.Handle)
                        fireEvent = true;
                }
                else
                {
                    if (currentAttachmentPreviewerWindow != null)
                        fireEvent = true;
                }

                if (fireEvent)
                {
                    FireEvent(PreviewerWindowChanged, currentAttachmentPreviewerWindow);
                    _lastKnownAttachmentPreviewerWindow = currentAttachmentPreviewerWindow;
                }
            }

            if (_selectionSource != null)
            {
                var doPoll = false;
                if (SelectionChanged != null || SelectionStateChanged != null)
                {
                    // With a selection source the counter is decremented before the test, so
                    // ResetSelection(1) lets the poll run on the very next check and
                    // ResetSelection(2) on the one after.
                    if (_selectionIgnoreTicks > 0)
                        _selectionIgnoreTicks--;
                    doPoll = (_selectionIgnoreTicks <= 0);
                }
                if (doPoll)
                {
                    // Poll is called before HasSourceStateBeenModified is read.
                    _selectionSource.Poll();

                    if (SelectionStateChanged != null)
                        if (_selectionSource.HasSourceStateBeenModified)
                            FireEvent(SelectionStateChanged);
                }
            }
            else if (_outlookInterface != null && _parentWindowRef != null && _parentWindowRef.Type == OutlookHandleType.ExplorerWindow)
            {
                if (SelectionChanged != null)
                {
                    // Here the counter is tested before it is decremented and the check returns
                    // early, so ResetSelection(1) skips one whole check and the selection is read
                    // on the second.
                    if (_selectionIgnoreTicks > 0)
                    {
                        _selectionIgnoreTicks--;
                        return;
                    }
                    if (_updateSelection)
                    {
                        _updateSelection = false;
                        var selection = GetSelection();
                        // An event fires only when the selection differs from the last one
                        // reported, or when nothing has been reported yet or since ResetSelection.
                        if (_prevSelection == null || !_prevSelection.IsSameAs(selection))
                        {
                            FireEvent(SelectionChanged, selection);
                            _prevSelection = selection;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resets the selection, will be treated as a change
        /// </summary>
        /// <remarks>
        /// The next check after the given number of poll ticks fires the SelectionChanged event.
        /// </remarks>
        public void ResetSelection(int delayTicks = 1)
        {
            ConfirmMainThread();

            // Clearing the previous selection, setting the delay and raising the flag together
            // make the next selection read count as a change, even if it matches the old one.
            _prevSelection = null;
            _selectionIgnoreTicks = delayTicks;
            _updateSelection = true;
        }

        private static readonly OfficeSelectionInfoNoSelection NoSelection = new OfficeSelectionInfoNoSelection();
    }
}
