using System;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    ///     A SelectionMonitor for PowerPoint selections.
    /// </summary>
    /// <remarks>
    ///     Note that in a Shared Assembly environment, if the Cached
    ///     Instance provided by the PowerPointApplication module is
    ///     used to produce a PowerPointMonitor, modifications to the
    ///     application selection will be reflected in all Shared
    ///     object instances.
    /// </remarks>
    public class PowerPointMonitor : OfficeContextMonitor
    {
        #region "Constructors"

        /// <summary>
        ///     Constructs a PowerPointMonitor.
        /// </summary>
        /// <param name="pptApplication">PowerPojint Application Wrapper.</param>
        public PowerPointMonitor (PowerPointApplication pptApplication)
        {
            // Each constructor sets the delay before Init, since Init starts polling right away.
            _selChangeDelay = SelectionChangeDelayInMilliseconds;
            Init(pptApplication);
        }

        /// <summary>
        ///     Constructs a PowerPointMonitor.
        /// </summary>
        /// <param name="pptApplication">PowerPoint Application Wrapper.</param>
        /// <param name="selChangeDelay">
        ///     Recommended minimum amount by which a selection change
        ///     should affect a new PowerPointSelectionInfo instance.
        /// </param>
        public PowerPointMonitor (PowerPointApplication pptApplication, int selChangeDelay)
        {
            _selChangeDelay = selChangeDelay;
            Init(pptApplication);
        }

        /// <summary>
        /// Creates the selection monitor
        /// </summary>
        /// <param name="pptApplication">Power Point application</param>
        private void Init (PowerPointApplication pptApplication)
        {
            if (pptApplication == null)
            {
                // The parameter name given in the exception is "appRef" even though the argument
                // is pptApplication.
                throw new ArgumentNullException("appRef", "PPT monitor must be initialized with a valid application reference.");
            }
            _pptApplication = pptApplication;
            StartPolling();
        }

        #endregion "Constructors"

        #region "Members"

        protected PowerPointApplication _pptApplication;

        private PowerPointSelectionInfoBase _prevSelection;

        #endregion "Members"

        #region "Events"

        /// <summary>
        ///     EventHandler called when there is a change in the
        ///     current selection.
        /// </summary>
        public event EventHandler<SelectionChangedEventArgs> SelectionChanged;

        #endregion "Events"

        #region OnDispose

        protected override void OnDispose ()
        {
            _pptApplication = null;
            // Drops all subscribers so that a late poll fires to nobody.
            SelectionChanged = null;
        }

        #endregion OnDispose

        #region "Selection Monitor Abstract Member Implementations"

        /// <summary>
        ///     Simple accessor for the PowerPointSelectionInfo in the Monitor.
        /// </summary>
        public PowerPointSelectionInfoBase CurrentSelection
        {
            get { return _prevSelection; }
        }

        /// <summary>
        ///     Gets the current PowerPoint application.
        /// </summary>
        protected override OfficeApplication OfficeApp
            => _pptApplication;

        /// <summary>
        /// Returns true if there are any listeners for any selection event
        /// and we've been told how to extract selection information.
        /// </summary>
        protected override bool HaveEventListeners => SelectionChanged != null;

        /// <summary>
        ///     Check for selection change in the PowerPointApplicationWrapper.
        /// </summary>
        protected override void CheckForChangeInSelection ()
        {
            // Checked before the selection is read, so no COM selection calls are made during a
            // slide show or while the app is busy.
            if (PPTApp.InSlideShowMode)
            {
                // can't select anything when in show mode and we don't need
                // crap like feedback telling us which shape is selected
                return;
            }

            //skip this iteration if app is busy
            if (PPTApp.AppIsBusy)
            {
                return;
            }

            var latestSel = GetSelection();

            // Without a previous selection any result fires, so the first poll always raises
            // SelectionChanged.
            if (_prevSelection == null || !_prevSelection.IsSameAs(latestSel))
            {
                // Reset the selection change delay to ensure an object change
                // will not force a new object creation to quickly.
                _selectionChangedDelay = 0;
                // Stored before the event is raised, so handlers that read CurrentSelection see
                // the new value.
                _prevSelection = latestSel;
                FireEvent(SelectionChanged, latestSel);
            }
        }

        public PowerPointApplication PPTApp
        {
            get
            {
                return _pptApplication;
            }
        }

        public void InvalidatePreviousSelection()
        {
            // Forces the next poll to raise SelectionChanged even if the selection has not
            // changed.
            _prevSelection = null;
        }

        #endregion "Selection Monitor Abstract Member Implementations"

        #region "Convenience Methods (Getters)"

        /// <summary>
        ///     Convenience method for getting the current PowerPoint
        ///     selection and packing it into an PowerPointSelectionInfo
        ///     instance.
        /// </summary>
        /// <returns>PowerPointSelection instance.</returns>
        protected virtual PowerPointSelectionInfoBase GetSelection ()
        {
            return PowerPointSelectionInfoFactory.NewPowerPointSelectionInfo(_pptApplication);
        }

        #endregion "Convenience Methods (Getters)"
    }
}
