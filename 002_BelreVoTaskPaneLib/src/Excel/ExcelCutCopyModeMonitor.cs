/*
 * Polls Excel's cut/copy mode and raises CutCopyModeChanged whenever the polled value differs from
 * the last one seen. The constructor records the starting state before polling begins, so the
 * first poll does not report a change. Polling stops once the Excel application is no longer
 * valid.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    using System;
    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Office;

    public class ExcelCutCopyModeMonitor : OfficeMonitor
    {
        protected Microsoft.Office.Interop.Excel.Application _app;
        private bool _previousState;

        public event EventHandler CutCopyModeChanged;

        public ExcelCutCopyModeMonitor(Microsoft.Office.Interop.Excel.Application appRef)
        {
            if (appRef == null)
            {
                throw new ArgumentNullException("appRef", "Excel CutCopyMode monitor must be initialized with a valid application reference.");
            }

            _app = appRef;
            _previousState = GetCurrentState();

            base.StartPolling();
        }

        /// <summary>
        /// Interval value the base polling uses, 503.
        /// </summary>
        protected override int PollFrequency => 503;    // prime number

        protected override void OnDispose()
        {
            CutCopyModeChanged = null;
            _app = null;
        }

        /// <summary>
        /// Tells the base whether any handler is subscribed.
        /// </summary>
        protected override bool HaveEventListeners => CutCopyModeChanged != null;

        protected override void OnPollCallback()
        {
            try
            {
                if (!Globals.ExcelApplication.AppIsValid())
                {
                    base.StopPolling();
                    return;
                }

                CheckForChangeInState();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void CheckForChangeInState()
        {
            var currentState = GetCurrentState();
            if (currentState != _previousState)
            {
                if (CutCopyModeChanged != null)
                {
                    CutCopyModeChanged(this, EventArgs.Empty);
                }

                // Stored only after the event is raised, so if a handler throws, the same change
                // is reported again on the next poll.
                _previousState = currentState;
            }
        }

        /// <summary>
        /// Errors are read as false, so a failure while Excel is in cut/copy mode looks like
        /// leaving that mode.
        /// </summary>
        private static bool GetCurrentState()
        {
            try
            {
                return Globals.ExcelApplication.IsInCutCopyMode();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return false;
            }
        }
    }
}
