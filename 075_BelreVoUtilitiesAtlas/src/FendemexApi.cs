using BelreVo.Interop.BelreVo_API;

namespace BelreVo.Utilities.Atlas
{
    public static class FendemexApi
    {
        /// <summary>Creates or reconnects to the COM object for the current Workstation API instance.</summary>
        /// <param name="fendemex">The COM object to reconnect, or set as the new one (Destination of ref parameter).</param>
        /// <param name="productName">The FENDEMEX product name to use to connect to the COM API.</param>
        public static void RenewFendemexReference(ref IBelreVo4 fendemex, string productName)
        {
            if (fendemex != null && !fendemex.IsStale())
            {
                return;
            }
            fendemex = new BelreVo_APIClass();
            ((IBelreVoAPIInternal)fendemex).Internal(productName);
        }

        /// <summary>
        /// Allow the owning process of the local COM object for the given BelreVo_API instance to appear
        /// in the foreground of the desktop.
        /// </summary>
        /// <param name="api">The IBelreVo4 instance owned by the process to receive foreground permission.</param>
        public static void AllowSetForegroundWindow(this IBelreVo4 api)
        {
            WinApi.AllowSetForegroundWindow((int)api.GetProcessId());
        }

        /// <summary>
        /// Flashes the target window if it's owned by the same Windows session.
        /// </summary>
        /// <param name="api">The IBelreVo4 instance owned by the process that we want to flash-activate</param>
        public static void FlashActivate(this IBelreVo4 api)
        {
            api.PokeFENDEMEX("<FlashActivateTerminalWindow/>");
        }

        /// <summary>
        /// Use this method to attempt getting the Windows ProcessId assigned to the
        /// currently running FENDEMEX instance.
        /// </summary>
        /// <param name="api">The IBelreVo4 API instance to use to effect the query.</param>
        /// <returns>The Windows ProcessId assigned to the FENDEMEX instance or 0 if there was a failure.</returns>
        public static uint GetProcessId(this IBelreVo4 api)
        {
            return (api.PeekFENDEMEX("<pid/>") as uint?).GetValueOrDefault();
        }

        /// <summary>Checks whether FENDEMEX is running currently.</summary>
        /// <returns>True if the FENDEMEX process is running, false otherwise.</returns>
        public static bool IsFendemexRunning()
        {
            return WinApi.IsProcessRunning("fendemex32.exe");
        }

        /// <summary>
        /// Uses a trivial API invocation to determine whether the given COM object has been
        /// disconnected due to the termination of its owning process or any other reason.
        /// </summary>
        /// <returns><c>true</c> if the COM object is in a disconnected state.</returns>
        private static bool IsStale(this IBelreVo4 api)
        {
            try
            {
                var onlineStateForSanity = api.IsOnline;
            }
            catch
            {
                return true;
            }
            return false;
        }
    }
}
