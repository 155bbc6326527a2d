// Interop assembly of the program's native Office utilities, written from its callers
// (059 CrashHandlerWrapper creates the crash handler for the lifetime of an add-in).
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.OfficeCppUtilities
{
    [ComVisible(true), Guid("9B0E4F27-61C3-4D2A-A8F5-7C1D3E92B640"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICrashHandler
    {
    }

    /// <summary>
    /// While an instance lives, an exception that nothing catches is written to the trace log
    /// before the process ends.
    /// </summary>
    [ComVisible(true), Guid("5F2A9D81-3B4E-4C07-9E6A-18D0B7C3F25E"), ClassInterface(ClassInterfaceType.None)]
    public class CrashHandlerClass : ICrashHandler
    {
        public CrashHandlerClass()
        {
            AppDomain.CurrentDomain.UnhandledException += OnUnhandledException;
        }

        ~CrashHandlerClass()
        {
            AppDomain.CurrentDomain.UnhandledException -= OnUnhandledException;
        }

        private static void OnUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Trace.TraceError("Unhandled exception{0}: {1}", e.IsTerminating ? " (terminating)" : string.Empty, e.ExceptionObject);
            Trace.Flush();
        }
    }
}
