/*
 * Completion arguments for a print job: either a cancel flag alone, or an error together with a
 * cancel flag, and never any user state.
 */
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Printing
{
    public class PrintCompletedEventArgs : AsyncCompletedEventArgs
    {
        public PrintCompletedEventArgs(bool cancelled)
            : base(null, cancelled, null)
        { }
        public PrintCompletedEventArgs(Exception error, bool cancelled)
            : base(error, cancelled, null)
        { }
    }
}
