using System;
using System.Diagnostics.CodeAnalysis;
using Microsoft.Office.Interop.Word;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Event arguments class for the zoom percentage event.
    /// </summary>
    public class WordEditorZoomChangedEventArgs : EventArgs
    {
        private readonly int _zoomPercentage;

        /// <returns>The last zoom percentage.</returns>
        public int ZoomPercentage
        {
            get { return _zoomPercentage; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="zoomPercentage">The Word Editor Zoom Percentage.</param>
        public WordEditorZoomChangedEventArgs(int zoomPercentage)
        {
            _zoomPercentage = zoomPercentage;
        }
    }

    /// <summary>
    /// Class that monitors the state of a Microsoft Word editor.
    /// 
    /// In this class, we monitor the following:
    ///     1. Selection changes.
    ///     2. Document content changes.
    ///     3. Zoom changes.
    /// </summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification="Need to refactor this class")]
    public class WordEditorMonitor : OfficeMonitor
    {
        private WordWindowRef _wordWindowRef;
        private OfficeSelectionInfoBase _prevSelection;
        private string _prevDocumentHash;
        /// <summary>
        /// -1 means no zoom has been read yet; the first real reading is stored without raising
        /// ZoomChanged.
        /// </summary>
        private int _prevZoomPercentage;

        /// <summary>
        /// This event will be triggered when a selection change occurs.
        /// </summary>
        public event EventHandler<SelectionChangedEventArgs> SelectionChanged;
        /// <summary>
        /// This event will be triggered when the content of the document changes.
        /// </summary>
        public event EventHandler<WordEditorContentChangedEventArgs> ContentChanged;

        /// <summary>
        /// This event will be triggered when the zoom percentage changes.
        /// </summary>
        public event EventHandler<WordEditorZoomChangedEventArgs> ZoomChanged;

        /// <summary>
        /// Checks to see if the class is done.
        /// </summary>
        public bool IsDead
        {
            get { return _completedShutDown; }
        }

        /// <returns>The Word Window Ref instance associated with this
        /// class.</returns>
        public WordWindowRef WordWindowRef
        {
            get { return _wordWindowRef; }
        }

        /// <returns>Whether or not there are listeners for selection changes,
        /// document content changes or zoom changes.</returns>
        protected override bool HaveEventListeners
        {
            get {
                // When none of the three events has a subscriber, the base class can skip polling.
                return SelectionChanged != null
                       || ContentChanged != null
                       || ZoomChanged != null;
            }
        }

        /// <returns>How frequently the timer should be poll.</returns>
        protected override int PollFrequency
        {
            get { return SelectionChangeDelayInMilliseconds; }
        }

        /// <summary>
        /// This method is called by OfficeMonitor.Dispose() to release all the
        /// C# event listener references.
        /// </summary>
        protected override void OnDispose()
        {
            // Only the SelectionChanged handler is cleared here; ContentChanged and ZoomChanged
            // keep their subscribers.
            SelectionChanged = null;
            _wordWindowRef = null;
        }

        /// <summary>
        /// Called on each poll; stops monitoring once the window is no longer
        /// valid, otherwise checks for changes.
        /// </summary>
        protected override void OnPollCallback()
        {
            try
            {
                // Once the Word window is gone the monitor disposes itself, which ends polling and
                // makes IsDead true.
                if (!_wordWindowRef.IsValid)
                {
                    Dispose();
                    return;
                }
                CheckForChanges();
            }
            catch (Exception e)
            {
                // Errors are logged and the poll ends; monitoring carries on at the next tick.
                OfficeLogger.Error(e);
            }
        }

        /// <summary>
        /// Constructs the class.
        /// </summary>
        /// <param name="app">The Word application.</param>
        public WordEditorMonitor(WordApplication app)
            : this(app.Hwnd)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="windowHandle">Window handle of the Word editor.</param>
        public WordEditorMonitor(IntPtr windowHandle)
        {
            // A zero handle is also what WordApplication.Hwnd returns on failure, so constructing
            // from the app throws in that case.
            if (windowHandle == IntPtr.Zero)
            {
                throw new ArgumentNullException("windowHandle", "WordEditorMonitor must be initialized with a valid window handle.");
            }

            _wordWindowRef = new WordWindowRef(windowHandle);

            Microsoft.Office.Interop.Word.Window window = _wordWindowRef.Window;
            if (window != null)
            {
                // The baseline hash is taken here so the first poll does not report unchanged text
                // as new content.
                _prevDocumentHash = WordDocumentChecksum.Calc(window.Document);
            }

            _prevZoomPercentage = -1;
            
            StartPolling();
        }

        /// <summary>
        /// Fires the selection changed event.
        /// </summary>
        /// <param name="handler">The selection changed event handler.</param>
        /// <param name="selection">The new selection.</param>
        private void FireEvent(EventHandler<SelectionChangedEventArgs> handler, OfficeSelectionInfoBase selection)
        {
            if (handler != null)
            {
                handler(this, new SelectionChangedEventArgs(selection));
            }
        }

        /// <summary>
        /// This method retrieves the current selection from the underlying Word
        /// editor.
        /// </summary>
        /// <returns>An OfficeSelectionInfoBase object which represents the
        /// currently selected object within the Word editor.</returns>
        private OfficeSelectionInfoBase GetSelection()
        {
            Microsoft.Office.Interop.Word.Window window = _wordWindowRef.Window;
            if (window == null)
            {
                return new OfficeSelectionInfoNoSelection();
            }

            Microsoft.Office.Interop.Word.Selection selection = window.Selection;
            if (selection == null)
            {
                return new OfficeSelectionInfoNoSelection();
            }

            return new WordSelectionInfoRange(selection);
        }
        
        /// <returns>True if the document content has changed.</returns>
        private bool CheckForContentChanges()
        {
            Microsoft.Office.Interop.Word.Window window = _wordWindowRef.Window;
            if (window == null)
            {
                // A window that has disappeared counts as a change only when a hash was recorded;
                // the stored hash is left as it is.
                return _prevDocumentHash != null;
            }

            var hash = WordDocumentChecksum.Calc(window.Document);
            // When the previous hash is null this always reports a change, even if the new hash is
            // null too.
            bool contentChanged = _prevDocumentHash == null
                || String.CompareOrdinal(_prevDocumentHash, hash) != 0;
            if (contentChanged)
                _prevDocumentHash = hash;

            return contentChanged;
        }

        /// <summary>
        /// This method is called at each poll interval while monitoring a Word
        /// editor to check for selection, content and zoom changes.
        /// </summary>
        private void CheckForChanges()
        {
            if (SelectionChanged != null)
            {
                OfficeSelectionInfoBase info = GetSelection();
                if (_prevSelection == null || !_prevSelection.IsSameAs(info))
                {
                    FireEvent(SelectionChanged, info);
                    // Updated only after the event fires, so a first poll with no earlier
                    // selection always raises the event once.
                    _prevSelection = info;
                }
            }
            if (ContentChanged != null && CheckForContentChanges())
            {
                // Passes the hash that CheckForContentChanges just stored, which is the new
                // content's hash.
                ContentChanged(this, new WordEditorContentChangedEventArgs(_prevDocumentHash));
            }
            
            if (ZoomChanged != null)
            {
                Microsoft.Office.Interop.Word.Window window = _wordWindowRef.Window;
                // Returning here skips only the zoom check, because selection and content were
                // handled above.
                if (window == null)
                    return;

                int newZoomPercentage = window.View.Zoom.Percentage;
                if (_prevZoomPercentage != newZoomPercentage)
                {
                    int oldZoomPercentage = _prevZoomPercentage;
                    _prevZoomPercentage = newZoomPercentage;
                    // fire the event only if the initialization value has been set
                    if (oldZoomPercentage >= 0)
                    {
                        ZoomChanged(this, new WordEditorZoomChangedEventArgs(newZoomPercentage));
                    }
                }
            }
        }
    }
}
