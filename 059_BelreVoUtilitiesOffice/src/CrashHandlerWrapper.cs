/*
 * Owns one COM crash-handler object created in the constructor and releases its reference once,
 * through Dispose or, failing that, the finalizer.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.OfficeCppUtilities;

namespace BelreVo.Utilities.Office
{
    public class CrashHandlerWrapper : IDisposable
    {
        private readonly ICrashHandler _crashHandler;

        private bool _disposed;

        public CrashHandlerWrapper()
        {
            _crashHandler = new CrashHandlerClass();
        }

        ~CrashHandlerWrapper()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Makes repeated Dispose calls a no-op.
            if (_disposed)
            {
                return;
            }

            // The disposing flag is not consulted, so the COM reference is released from either
            // path.
            if (_crashHandler != null && Marshal.IsComObject(_crashHandler))
            {
                Marshal.ReleaseComObject(_crashHandler);
            }

            _disposed = true;
        }
    }
}
