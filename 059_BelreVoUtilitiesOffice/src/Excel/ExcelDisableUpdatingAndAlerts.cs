using System;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelDisableUpdatingAndAlerts : IDisposable
    {
        private readonly ExcelDisableScreenUpdate _excelDisableScreenUpdate;
        private readonly ExcelDisableDisplayAlerts _excelDisableDisplayAlerts;
        private bool _disposed;

        /// <summary>
        /// Constructor.  Saves previous displayAlerts and screenUpdating properties, then disables them.
        /// </summary>
        public ExcelDisableUpdatingAndAlerts(ExcelApplication excelApplication)
        {
            // Failures are logged, not thrown; a field left null is skipped when disposing, so
            // only what was actually disabled gets restored.
            try
            {
                // Alerts are disabled before screen updating; if the second constructor throws,
                // alerts stay disabled until Dispose.
                _excelDisableDisplayAlerts = new ExcelDisableDisplayAlerts(excelApplication);
                _excelDisableScreenUpdate = new ExcelDisableScreenUpdate(excelApplication);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        ~ExcelDisableUpdatingAndAlerts()
        {
            Dispose(false);
        }

        /// <summary>
        /// Explicit dispose, should be called before object goes out of scope.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Restore update and alerts properties to their original values
        /// </summary>
        public void Dispose(bool disposing)
        {
            // The flag makes repeated Dispose calls and the later finalizer do nothing.
            if (!_disposed)
            {
                if (_excelDisableDisplayAlerts != null)
                {
                    // The disposing flag is passed on so each helper can tell an explicit call
                    // from the finalizer.
                    _excelDisableDisplayAlerts.Dispose(disposing);
                }
                if (_excelDisableScreenUpdate != null)
                {
                    _excelDisableScreenUpdate.Dispose(disposing);
                }
                _disposed = true;
            }
        }
    }
}
