/*
 * Implements the COM IOleMessageFilter callbacks and uses CoRegisterMessageFilter to install or
 * remove this filter for the calling thread. Incoming calls are always reported as handled.
 * Pending messages get default processing while a call waits. A rejected outgoing call is retried
 * only when the callee answered retry-later. Register and Revoke both discard the previous filter
 * that the API hands back.
 */
using EvtaTra;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;


namespace EvtaTra.Utilities
{
    /// <summary>
    /// http://stackoverflow.com/questions/10462878/messagefilter-irunningobjecttable-comexceptions-with-c-sharp
    /// </summary>
    public class MessageFilter : IOleMessageFilter
    {
        [DllImport("Ole32.dll")]
        private static extern int CoRegisterMessageFilter(IOleMessageFilter newFilter, out IOleMessageFilter oldFilter);

        // Implement the IOleMessageFilter interface.
        int IOleMessageFilter.HandleInComingCall(int dwCallType, IntPtr hTaskCaller, int dwTickCount,
                                                 IntPtr lpInterfaceInfo)
        {
            return (int)UIRemoteCallFromComServerReturn.SERVERCALL_ISHANDLED;
        }

        int IOleMessageFilter.RetryRejectedCall(IntPtr hTaskCallee, int dwTickCount, int dwRejectType)
        {
            // Any other reject type cancels the outgoing call rather than retrying it.
            if (dwRejectType == (int)UIRemoteCallFromComServerReturn.SERVERCALL_RETRYLATER)
                return (int)IOleMessageFilterConstants.Retry;

            return (int)IOleMessageFilterConstants.Cancel;
        }
        int IOleMessageFilter.MessagePending(IntPtr hTaskCallee, int dwTickCount, int dwPendingType)
        {
            return (int)MessagePendingConstants.PENDINGMSG_WAITDEFPROCESS;
        }

        #region Register/Revoke Helper Functions  
        public static void Register()
        {
            IOleMessageFilter newFilter = new MessageFilter();
            IOleMessageFilter oldFilter = null;
            CoRegisterMessageFilter(newFilter, out oldFilter);
        }

        public static void Revoke()
        {
            IOleMessageFilter oldFilter = null;
            // Passing null removes the current filter instead of restoring the one that Register
            // replaced.
            CoRegisterMessageFilter(null, out oldFilter);
        }
        #endregion
    }
}
