/*
 * Cancels an Excel workbook close from a before-close handler, raises ClosePrevented and releases
 * the workbook COM reference. The IsClosePrevented setter ties finalization registration to its
 * flag.
 */
using System;
using EvtaTra.Utilities;
using Microsoft.Office.Interop.Excel;

namespace DMUtilities
{
    public class WorkbookCloseBlocker
    {
        private bool _isClosePrevented;

        public event EventHandler ClosePrevented;

        ~WorkbookCloseBlocker()
        {
            bool temp = IsClosePrevented;
        }

        private bool IsClosePrevented
        {
            get
            {
                return _isClosePrevented;
            }
            set
            {
                _isClosePrevented = value;
                // Setting true re-registers the object for finalization, and setting false
                // suppresses it.
                if (_isClosePrevented)
                {
                    GC.ReRegisterForFinalize(this);
                }
                else
                {
                    GC.SuppressFinalize(this);
                }
            }
        }

        private void WorkbookBeforeClose(Workbook workbook, ref bool cancel)
        {
            try
            {
                // The notification catches subscriber exceptions itself, so cancel is still set
                // after it.
                NotifyClosePrevented();
                cancel = true;
                // The handler's workbook reference is released after the cancel flag is set.
                ComObjectReleaser.ReleaseIfNotNull(workbook);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void NotifyClosePrevented()
        {
            try
            {
                ClosePrevented?.Invoke(this, new EventArgs());
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }
    }
}
