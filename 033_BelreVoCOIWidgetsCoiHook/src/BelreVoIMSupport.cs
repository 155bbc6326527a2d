/*
 * Opens the web support page in the default browser, choosing the staging or production address by
 * asking a COM environment manager which service environment is active. Failures are logged, not
 * thrown. If reading the environment fails, the check returns false and the production address is
 * used.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using BelreVo.Interop.Environment;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    public static class BelreVoIMSupport
    {
        public static void OpenWebIM()
        {
            try
            {
                if (Staging())
                {
                    Process.Start("https://support-staging.example/support");
                }
                else
                {
                    Process.Start("https://support.example/support");
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to launch BelreVo Web IMSupport", e);
            }
        }

        private static bool Staging()
        {
            var retVal = false;
            var environmentManager = new EnvironmentManagerClass();
            try
            {
                retVal = environmentManager.ServiceEnvironment == EnvironmentType_t.EnvironmentType_Staging;
            }
            catch (Exception e)
            {
                Log.Error("Failed to check current environment", e);
            }
            finally
            {
                // Released in finally so the COM object is freed even when reading
                // ServiceEnvironment throws.
                Marshal.FinalReleaseComObject(environmentManager);
            }
            return retVal;
        }
    }
}
