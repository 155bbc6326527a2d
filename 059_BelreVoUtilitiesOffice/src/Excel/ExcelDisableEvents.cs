/*
 * Switches Excel's EnableEvents off while this object lives and, on Dispose, puts back the value
 * it found, so code inside a using block does not fire event handlers.
 */
using System;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Turns Excel's events off for the lifetime of this object, and back to what they were on
    /// Dispose.
    /// </summary>
    public class ExcelDisableEvents : IDisposable
    {
        private readonly Application _excelApp;
        private readonly bool _previousEnableEvents;
        private bool _disposed;

        public ExcelDisableEvents(Application excelApp)
        {
            _excelApp = excelApp;
            if (_excelApp == null)
            {
                return;
            }

            // The found value is kept so that Dispose restores it, and events that were already
            // off stay off.
            _previousEnableEvents = _excelApp.EnableEvents;
            _excelApp.EnableEvents = false;
        }

        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            try
            {
                // Writes only when the value differs; a failure is logged, not thrown, and
                // _disposed is set anyway.
                if (_excelApp != null && _excelApp.EnableEvents != _previousEnableEvents)
                {
                    _excelApp.EnableEvents = _previousEnableEvents;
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
