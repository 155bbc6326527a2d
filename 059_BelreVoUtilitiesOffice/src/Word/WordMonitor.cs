using System;

namespace BelreVo.Utilities.Office.Word
{
    using Word = Microsoft.Office.Interop.Word;
    /// <summary>
    /// Office monitor to catch changes to the user's selection in Word and inform any interested parties
    /// </summary>
    public class WordMonitor : OfficeContextMonitor
    {
        #region Private Fields

        protected WordApplication _wordApplication;
        WordSelectionInfoBase       _prevSelection;

        #endregion

        public event EventHandler<SelectionChangedEventArgs> BufferedSelectionChanged;

        /// <summary>
        /// Getter-only method to return the Monitor's current selection. This is currently used by Hover Window, but this may need to be a different method for getting it.
        /// </summary>
        public WordSelectionInfoBase CurrentSelection
        {
            get
            {
                return _prevSelection;
            }
        }

        #region Properties

        protected override OfficeApplication OfficeApp
        {
            get { return _wordApplication; }
        }

        #endregion

        public WordApplication WordApp
        {
            get { return _wordApplication; }
        }

        /// <summary>
        /// Initialize the WordMonitor with the default refresh rate
        /// </summary>
        /// <param name="wordApplication"></param>
        public WordMonitor(WordApplication wordApplication)
        {
            // Uses the default delay; the other constructor lets the caller tune it.
            _selChangeDelay = SelectionChangeDelayInMilliseconds;
            Init(wordApplication);
        }

        /// <summary>
        /// Initialize the Word Monitor with the given application reference
        /// </summary>
        /// <param name="wordApplication"></param>
        public WordMonitor(WordApplication wordApplication, int selChangeDelay)
        {
            _selChangeDelay = selChangeDelay;
            Init(wordApplication);
        }

        /// <summary>
        /// Start the monitor, using the given application reference
        /// </summary>
        void Init(WordApplication wordApplication)
        {
            if (wordApplication == null)
            {
                // The parameter name in the exception differs from the actual argument name.
                throw new ArgumentNullException("appRef", "Word monitor must be initialized with a valid application reference.");
            }

            _wordApplication = wordApplication;
            // Polling starts at once, so the application field must be assigned first.
            StartPolling();
        }

        protected override void OnDispose()
        {
            _wordApplication = null;
            BufferedSelectionChanged = null;
        }

        protected override bool HaveEventListeners
        {
            get { return BufferedSelectionChanged != null; }
        }

        #region Abstract Implementations

        protected override void CheckForChangeInSelection()
        {
            // Polling is skipped while Word is busy, so a tick is lost instead of queued.
            if (WordApp.AppIsBusy)
                return;

            var curSelect = GetSelection();
            if (curSelect == null)
                return;
            // A change resets the counter, and the event fires only after the selection stays the
            // same for _selectionChangedBuffer ticks. Because it fires on equality and not above
            // it, it fires once per stable selection.
            if (_prevSelection == null || !_prevSelection.IsSameAs(curSelect))
            {
                _selectionChangedDelay = 0;
                _prevSelection = curSelect;
            }
            else if (++_selectionChangedDelay == _selectionChangedBuffer)
            {
                FireEvent(BufferedSelectionChanged, curSelect);
            }
        }

        public void InvalidatePreviousSelection()
        {
            // Forces the next poll to treat the selection as new, which restarts the debounce.
            _prevSelection = null;
        }

        /// <summary>
        /// Determine the type of the selection and create an object for it
        /// to pass along to anyone who has subscribed to our events
        /// </summary>
        protected virtual WordSelectionInfoBase GetSelection()
        {
            var window = WordApp.ActiveWindow;
            Word.Selection selection = null;
            if (window != null)
            {
                selection = window.Selection;
            }
            // A null window leaves the selection null here, so there is nothing to report.
            if (selection == null)
                return null;
            return selection.Type == Word.WdSelectionType.wdNoSelection ? new WordNoSelection(selection) : new WordSelectionInfoRange(selection);
        }
        #endregion
    }
}
