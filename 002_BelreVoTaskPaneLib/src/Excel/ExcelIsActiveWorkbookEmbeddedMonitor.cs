/*
 * Watches whether the active workbook is embedded and raises IsActiveWorkbookEmbeddedChanged when
 * that flag flips. Construction records the starting value and starts the base OfficeMonitor
 * polling, and each poll compares the current value with the last one seen. Polling is stopped
 * once the application is no longer valid or runs as a multiple-document interface.
 */
using System;
using System.Timers;
using BelreVo.Utilities.Office;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// This class is reponsible for reporting when a the active workbook becomes embedded
    /// and providing a mechanism to check for this state
    /// </summary>
    public class ExcelIsActiveWorkbookEmbeddedMonitor : OfficeMonitor
    {
        public event EventHandler IsActiveWorkbookEmbeddedChanged;

        protected Application _app;

        /// <summary>
        /// The last value seen; it is updated only after listeners have been notified.
        /// </summary>
        private bool _previousState;

        internal ExcelIsActiveWorkbookEmbeddedMonitor(Application appRef)
        {
            Init(appRef);
        }

        #region Implementation

        // Init when we are clean after dispose, or on creation
        private void Init(Application appRef)
        {
            if (appRef == null)
            {
                throw new ArgumentNullException("appRef", "Excel window monitor must be initialized with a valid application reference.");
            }

            _app = appRef;
            _previousState = GetCurrentState();
            base.StartPolling();
        }

        protected override int PollFrequency
        {
            get
            {
                // The polling value that this monitor hands to OfficeMonitor.
                return 1000;
            }
        }

        protected override void OnDispose()
        {
            // Removes all handlers at once, together with the application reference.
            IsActiveWorkbookEmbeddedChanged = null;
            _app = null;
        }

        protected override bool HaveEventListeners
        {
            get
            {
                return IsActiveWorkbookEmbeddedChanged != null;
            }
        }

        protected override void OnPollCallback()
        {
            try
            {
                // Checks the shared Globals application, not _app.
                if (!Globals.ExcelApplication.AppIsValid() ||
                    Globals.ExcelApplication.IsMultiDocumentInterface)
                {
                    // If the application has quit, then stop scanning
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
            try
            {
                bool currentState = GetCurrentState();
                if (currentState != _previousState)
                {
                    if (IsActiveWorkbookEmbeddedChanged != null)
                    {
                        IsActiveWorkbookEmbeddedChanged(this, EventArgs.Empty);
                    }
                    // If a handler throws, this line is skipped, so the same change is reported
                    // again on the next poll.
                    _previousState = currentState;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private bool GetCurrentState()
        {
            try
            {
                return Globals.ExcelApplication.IsActiveWorkbookEmbedded;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                // An error reads as not embedded, which can itself raise a change event when the
                // previous state was true.
                return false;
            }
        }

        #endregion
    }
}
