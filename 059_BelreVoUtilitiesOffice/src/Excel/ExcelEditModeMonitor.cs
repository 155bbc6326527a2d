/*
 * Polls an Excel application through the OfficeMonitor base class and raises EditModeChanged
 * whenever IsInEditMode differs from the last value seen. The constructor reads the poll interval
 * and calls Init, which stores the application and starts polling. Each OnPollCallback stops
 * polling once the application is no longer valid, skips the check while Excel is busy if
 * DontNotifyIfExcelBusy is set, and otherwise compares and fires. Errors in construction and in
 * polling are logged, not thrown.
 */
using System;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Monitors the excel application for edit mode changes.
    /// </summary>
    public class ExcelEditModeMonitor : OfficeMonitor
    {
        #region Events
        public event EventHandler<EditModeChangedEventArgs> EditModeChanged;
        #endregion

        #region Instance Properties.
        /// <summary>
        /// To be set from the outside
        /// </summary>
        public bool DontNotifyIfExcelBusy { get; set; }

        #endregion


        #region Private Variables.

        //=> May be null if Excel is closed.
        protected ExcelApplication _excelApplication;
        /// <summary>
        /// Poll interval, read once at construction and returned by PollFrequency.
        /// </summary>
        private readonly int _selChangeDelay;

        #endregion
        public ExcelEditModeMonitor(ExcelApplication excelApplication)
        {
            // A null application is logged here rather than thrown, so the monitor is left created
            // but never polling.
            try
            {
                _selChangeDelay = SelectionChangeDelayInMilliseconds;
                Init(excelApplication);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void Init(ExcelApplication excelApplication)
        {
            if (excelApplication == null)
            {
                throw new ArgumentNullException("appRef", "Excel monitor must be initialized with a valid application reference.");
            }

            _excelApplication = excelApplication;

            // Polling starts only after _excelApplication is set, because the callback
            // dereferences it.
            StartPolling();
        }

        private void CheckForChangeInExcelEditMode()
        {
            bool isInEditMode = _excelApplication.IsInEditMode;
            // _previousEditMode starts false, so only transitions fire: a first poll that finds
            // Excel in edit mode raises true, and a first poll that finds it not in edit mode
            // raises nothing.
            if (isInEditMode != _previousEditMode)
            {
                FireEvent(EditModeChanged, isInEditMode);
                // Updated only after the handlers return; if a handler throws, the catch in
                // OnPollCallback logs the error and the next poll fires the same change again.
                _previousEditMode = isInEditMode;
            }
        }

        private void FireEvent(EventHandler<EditModeChangedEventArgs> handler, bool excelEditMode)
        {
            if (handler != null)
            {
                handler(this, new EditModeChangedEventArgs(excelEditMode));
            }
        }

        private bool _previousEditMode;

        protected override void OnDispose()
        {
            _excelApplication = null;
            // Dropping all subscribers here means no event can fire after disposal.
            EditModeChanged = null;
        }

        protected override void OnPollCallback()
        {
            try
            {            
                // Once the application is invalid, polling stops for good and nothing more is
                // checked.
                if (!_excelApplication.AppIsValid())
                {
                    StopPolling();
                    return;
                }

                // If we are in excel and the above statement did not throw any exceptions.
                if (DontNotifyIfExcelBusy && _excelApplication.HasActiveWorkbook && _excelApplication.AppIsBusy)
                {
                    // The mode is not compared while busy, so a change made during that time is
                    // reported on the first poll that finds Excel not busy.
                    return;
                }

                CheckForChangeInExcelEditMode();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        protected override bool HaveEventListeners
        {
            get { return EditModeChanged != null; }
        }

        protected override int PollFrequency
        {
            get { return _selChangeDelay; }
        }
    }
}
