using Microsoft.Office.Core;
using System;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Disables macros for the lifetime of this object.
    /// </summary>
    public class ExcelDisableMacros : IDisposable
    {
        /// <summary>
        /// Reference to the excel application object.
        /// </summary>
        private ExcelApplication _excelApplication;
        /// <summary>
        /// Used to store the original macro security setting before it is modified.
        /// </summary>
        private MsoAutomationSecurity _previousMacrosSecuritySetting;

        /// <summary>
        /// This guards Dispose so the setting is restored at most once, even if both Dispose and
        /// the finalizer run.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="ExcelDisableMacros"/> class, and sets the automation security
        /// to ForceDisable.
        /// </summary>
        /// <param name="excelApplication">The excel application object</param>
        public ExcelDisableMacros(ExcelApplication excelApplication)
        {
            // Macros are switched off as soon as the object is constructed, so wrap its use in a
            // using block to make sure the previous setting comes back.
            Initialize(excelApplication);
        }
        /// <summary>
        /// Stores the application object, stores the previous automation security setting
        /// and sets the automation security setting to ForceDisable
        /// </summary>
        /// <param name="excelApplication">The application object</param>
        private void Initialize(ExcelApplication excelApplication)
        {
            _excelApplication = excelApplication;
            // With a null application nothing is stored or changed, and Dispose later does
            // nothing.
            if (_excelApplication == null)
            {
                return;
            }
            // The old setting has to be captured before the overwrite, because Dispose writes it
            // back.
            _previousMacrosSecuritySetting = _excelApplication.AutomationSecurity;
            _excelApplication.AutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityForceDisable;
        }

        #region Calls when object dies or is disposed

        /// <summary>
        /// Finalizes an instance of the <see cref="ExcelDisableMacros"/> class.
        /// </summary>
        ~ExcelDisableMacros()
        {
            Dispose(false);
        }

        /// <summary>
        /// Restores the previous automation security setting.
        /// </summary>
        /// <param name="disposing">Indicates whether the resources are being disposed by the programmer or by the garbage collector</param>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                // The setting is written only when it differs from the captured one, which avoids
                // a needless COM call. This path also runs from the finalizer thread, where the
                // application object may already be unusable.
                if (_excelApplication != null && _excelApplication.AutomationSecurity != _previousMacrosSecuritySetting)
                {
                    _excelApplication.AutomationSecurity = _previousMacrosSecuritySetting;
                }
                _disposed = true;
            }
        }

        /// <summary>
        /// Releases all resources used by this <see cref="ExcelDisableMacros"/> object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Once Dispose has restored the setting, the finalizer has nothing left to do.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
