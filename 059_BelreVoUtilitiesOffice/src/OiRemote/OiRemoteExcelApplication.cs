using BelreVo.Utilities.Office.Excel;
using static BelreVo.Utilities.Atlas.Logger;

using Excel = Microsoft.Office.Interop.Excel;
using System;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Extends <see cref="ExcelApplication"/> with custom error handling.
    /// </summary>
    public class OiRemoteExcelApplication : ExcelApplication
    {
        /// <summary>
        /// Creates a <see cref="OiRemoteExcelApplication"/> instance.
        /// </summary>
        /// <param name="app">The Excel application to wrap.</param>
        public OiRemoteExcelApplication(Microsoft.Office.Interop.Excel.Application app) : base(app)  
        {            
        }

        /// <summary>
        /// Handles the error through the base implementation, then rethrows the given exception, if any,
        /// so that the caller receives it.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="error"></param>
        [SkipInLogStack]
        protected override void HandleError(Exception ex = default, string error = default)
        {
            // The base handling runs first so the error is still processed before it reaches the
            // caller.
            base.HandleError(ex, error);
            if (ex != null)
            {
                // Rethrowing with "throw ex" resets the stack trace to this method; when only a
                // message is given, nothing is thrown.
                throw ex;
            }
        }
    }
}
