/*
 * Two disposable scopes over the ExcelApplication wrapper: one turns ScreenUpdating off, the other
 * DisplayAlerts, and each keeps the value it found so Dispose can put it back. Dispose restores
 * the setting and suppresses finalization. If an object is never disposed, its finalizer does the
 * same restore with disposing false, which takes the same path.
 */
using System;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Turns Excel's screen updating off for the lifetime of this object, and back to what it was
    /// on Dispose.
    /// </summary>
    public class ExcelDisableScreenUpdate : IDisposable
    {
        private readonly ExcelApplication _excelApplication;
        private readonly bool _previousScreenUpdating;
        private bool _disposed;

        public ExcelDisableScreenUpdate(ExcelApplication excelApplication)
        {
            _excelApplication = excelApplication;
            if (_excelApplication == null)
            {
                return;
            }

            // Read before writing false, so nested scopes work: an inner scope that finds updating
            // already off restores off, and only the outermost turns it back on.
            _previousScreenUpdating = _excelApplication.ScreenUpdating;
            _excelApplication.ScreenUpdating = false;
        }

        /// <summary>
        /// Runs only when Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~ExcelDisableScreenUpdate()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            try
            {
                // Writes back only when the value differs; a failure is logged, not thrown, and
                // _disposed is set anyway, so later calls do nothing.
                if (_excelApplication != null && _excelApplication.ScreenUpdating != _previousScreenUpdating)
                {
                    _excelApplication.ScreenUpdating = _previousScreenUpdating;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }

            _disposed = true;
        }
    }

    /// <summary>
    /// Turns Excel's alerts off for the lifetime of this object, and back to what they were on
    /// Dispose.
    /// </summary>
    public class ExcelDisableDisplayAlerts : IDisposable
    {
        private readonly ExcelApplication _excelApplication;
        private readonly bool _previousDisplayAlerts;
        private bool _disposed;

        public ExcelDisableDisplayAlerts(ExcelApplication excelApplication)
        {
            _excelApplication = excelApplication;
            if (_excelApplication == null)
            {
                return;
            }

            // The same pattern as ExcelDisableScreenUpdate, applied to DisplayAlerts: the found
            // value is kept for Dispose.
            _previousDisplayAlerts = _excelApplication.DisplayAlerts;
            _excelApplication.DisplayAlerts = false;
        }

        ~ExcelDisableDisplayAlerts()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            try
            {
                if (_excelApplication != null && _excelApplication.DisplayAlerts != _previousDisplayAlerts)
                {
                    _excelApplication.DisplayAlerts = _previousDisplayAlerts;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }

            _disposed = true;
        }
    }
}
