/*
 * Asks Windows Terminal Services, through P/Invoke into wtsapi32.dll, for the client protocol type
 * of the current session, and reports whether it is the one value treated as Citrix.
 * GetSessionType runs the query, reads the result, frees the buffer and closes the server handle.
 * It logs and swallows errors, so callers always get an integer.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public class TerminalServices
    {
        /// <summary>
        /// -1 and a zero handle are the wtsapi32 conventions for the current session and the local
        /// server.
        /// </summary>
        private const Int32 WTS_CURRENT_SESSION = -1;
        private static IntPtr WTS_CURRENT_SERVER_HANDLE = IntPtr.Zero;

        /// <summary>
        /// Members are numbered implicitly from 0 and must follow the native enum order;
        /// ClientProtocolType is the seventeenth member, so 16 is passed.
        /// </summary>
        public enum WTS_INFO_CLASS
        {
            InitialProgram,
            ApplicationName,
            WorkingDirectory,
            OEMId,
            SessionId,
            UserName,
            WinStationName,
            DomainName,
            ConnectState,
            ClientBuildNumber,
            ClientName,
            ClientDirectory,
            ClientProductId,
            ClientHardwareId,
            ClientAddress,
            ClientDisplay,
            ClientProtocolType
        }

        [DllImport("wtsapi32.dll", EntryPoint = "WTSCloseServer")]
        static extern void WTSCloseServer(IntPtr hServer);
        [DllImport("wtsapi32.dll", EntryPoint = "WTSQuerySessionInformation")]
        public static extern bool WTSQuerySessionInformation(IntPtr hServer, int sessionId, WTS_INFO_CLASS wtsInfoClass, out IntPtr ppBuffer, out uint pBytesReturned);
        [DllImport("wtsapi32.dll", EntryPoint = "WTSFreeMemory")]
        static extern void WTSFreeMemory(IntPtr pMemory);

        public static bool IsRunningOnCitrix()
        {
            int clientProtocolType = GetSessionType(WTS_CURRENT_SERVER_HANDLE, WTS_CURRENT_SESSION);
            Log.Info($"Protocol type: {clientProtocolType}"); 
            // Only protocol type 1 returns true; 0, 2, any other value, and the -1 that
            // GetSessionType returns when the query fails all return false.
            switch (clientProtocolType)
            {
                case 0:
                    return false;
                case 1:
                    return true;
                case 2:
                    return false;
                default:
                    return false;
            }
        }

        static int GetSessionType(IntPtr server, int SessionId)
        {
            IntPtr pBuffer = IntPtr.Zero;
            uint uBytesReturned;
            int clientProtocolType = -1;
            try
            {
                try
                {
                    try
                    {
                        WTSQuerySessionInformation(
                                server,
                                SessionId,
                                WTS_INFO_CLASS.ClientProtocolType,
                                out pBuffer,
                                out uBytesReturned);
                        // The protocol type is read as a 16-bit value from the start of the
                        // returned buffer.
                        clientProtocolType = Marshal.ReadInt16(pBuffer);
                    }
                    catch (DllNotFoundException)
                    {
                        Log.Warn("Terminal services dll wtsapi32.dll not available");
                    }
                }
                finally
                {
                    // Runs even when the query or the read threw, so the buffer is released; an
                    // exception raised in this block is caught and logged by the outer handler.
                    WTSFreeMemory(pBuffer);
                    pBuffer = IntPtr.Zero;
                    CloseServer(server);
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
            return clientProtocolType;
        }

        static void CloseServer(IntPtr ServerHandle)
        {
            WTSCloseServer(ServerHandle);
        }
    }
}
