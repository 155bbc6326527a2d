/*
 * Completion arguments for exporting one page: either a cancel flag with no error, or an error
 * that is never marked cancelled, and never any user state.
 */
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    public class ExportPageCompletedEventArgs : AsyncCompletedEventArgs
    {
        public ExportPageCompletedEventArgs(bool cancelled)
            : base(null, cancelled, null)
        { }
        public ExportPageCompletedEventArgs(Exception error)
            : base(error, false, null)
        { }
    }
}
