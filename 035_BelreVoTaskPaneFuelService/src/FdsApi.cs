using System;
using BelreVo.Interop.DataService;

namespace BelreVo.TaskPane.FuelService
{
    /// <summary>
    /// Encapsulates calls to communicate with the BelreVo Data Services API.
    /// </summary>
    public static class FdsApi
    {
        private static readonly Lazy<AuthDialogClass> AuthDialogForPolling = new Lazy<AuthDialogClass>();
        private static bool _haveLoggedConnectionError;

        /// <summary>
        /// Checks whether FDSAPI acknowledges that there is an established connection to the FDE backend API.
        /// </summary>
        public static bool IsOnline()
        {
            try
            {
                // The dialog object is created once on first use and reused by every poll.
                bool isOnline = AuthDialogForPolling.Value.IsOnline();
                // Reset after success so that the next failure is logged again.
                _haveLoggedConnectionError = false;
                return isOnline;
            }
            catch (Exception error)
            {
                // Only the first failure in a run of failures is logged, so a dead connection
                // polled every two seconds does not flood the log.
                if (!_haveLoggedConnectionError)
                {
                    _haveLoggedConnectionError = true;
                    FuelServiceLogger.Error("IsOnline failed", error);
                }

                // Any failure of the check is reported as offline.
                return false;
            }
        }

        public static void LogOn()
        {
            try
            {
                IAuthDialog authDialog = new AuthDialogClass();
                authDialog.LogOn();
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
        }
    }
}
