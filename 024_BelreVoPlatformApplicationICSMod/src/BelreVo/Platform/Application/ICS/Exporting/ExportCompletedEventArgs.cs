/*
 * Completion arguments for an asynchronous export, carrying an error and a cancel flag but never
 * any user state.
 */
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    public class ExportCompletedEventArgs : AsyncCompletedEventArgs
    {
        public ExportCompletedEventArgs(Exception error, bool cancelled)
            : base(error, cancelled, null)
        { }
    }
}
