/*
 * Completion arguments for an asynchronous chart export, built on AsyncCompletedEventArgs, with
 * constructors for a cancel-only result, an error-only result and a full result.
 */
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    public class ExportChartCompletedEventArgs : AsyncCompletedEventArgs
    {
        public ExportChartCompletedEventArgs(bool cancelled)
            : base(null, cancelled, null)
        { }
        /// <summary>
        /// An error-only result is never marked as cancelled and carries no user state.
        /// </summary>
        public ExportChartCompletedEventArgs(Exception error)
            : base(error, false, null)
        { }
        public ExportChartCompletedEventArgs(Exception error, bool cancelled, object userState)
            : base(error, cancelled, userState)
        { }
    }
}
