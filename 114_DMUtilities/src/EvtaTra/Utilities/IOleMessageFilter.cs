/*
 * Declares a COM message-filter interface for managed code to implement, with three callbacks.
 */
using System;
using System.Runtime.InteropServices;

namespace EvtaTra.Utilities
{
    /// <summary>
    /// ComImport binds this to the existing COM interface, and its methods map to vtable slots in
    /// the order declared.
    /// </summary>
    [ComImport, Guid("00000016-0000-0000-C000-000000000046"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IOleMessageFilter
    {
        /// <summary>
        /// PreserveSig returns raw int results instead of raising exceptions.
        /// </summary>
        [PreserveSig]
        int HandleInComingCall
            (
            int dwCallType,
            IntPtr hTaskCaller,
            int dwTickCount,
            IntPtr lpInterfaceInfo
            );

        [PreserveSig]
        int RetryRejectedCall
            (
            IntPtr hTaskCallee,
            int dwTickCount,
            int dwRejectType
            );

        [PreserveSig]
        int MessagePending
            (
            IntPtr hTaskCallee,
            int dwTickCount,
            int dwPendingType
            );

    }
}
