/*
 * Checks a user's access rights through ThirdPipeWrapper, logging download failures instead of
 * throwing them. The super-client check asks the wrapper first and retries up to three times on
 * failure. It consults the online service only after every attempt failed, or when the user
 * variable ICS_ENABLE_ONLINE_SUPER_CLIENT_CHECK is "1".
 */
using System;
using static BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FetcherWrapper;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.DataServices;

namespace BelreVo.Platform.Application.ICS.Utilities {
    public class CaccessUtilities {
        #region Member vars
        const int nTrialsMax = 3;
        #endregion

        public static bool HasCode(string code){

            bool hasCode = false;

            try
            {
                // A DownloadException is logged and yields false; other exceptions reach the
                // caller.
                hasCode = ThirdPipeWrapper.HasCAccessCode(code);
            }
            catch (DownloadException e)
            {
                AtlasLogger.Error(e);
            }

            return hasCode;
        }

        public static bool HasSuperClientAccess(int iRetries = nTrialsMax)
        {
            bool canUseOffline = true;

            // BEGIN CHCRTNA-749: Super Client Access Offline Support
            try
            {
                if (ThirdPipeWrapper.HasSuperClientAccess())
                    return true;
            }
            catch (DownloadException ex)
            {
                canUseOffline = false;
                // The attempt number is nTrialsMax - iRetries + 1, so iRetries 3, 2 and 1 log as
                // attempts 1, 2 and 3. After the third failure the count reaches 0 and control
                // falls through to the online check.
                AtlasLogger.Error(
                    new Exception
                    (
                        "Failed to check the user's Super Client Access. Exception thrown from ThirdPipeWrapper. Retry#" +
                        " : " + (nTrialsMax - iRetries + 1), ex)
                    );

                if (--iRetries > 0)
                    return HasSuperClientAccess(iRetries);
            }
            // END CHCRTNA-749: Super Client Access Offline Support

            var useOnline = Environment.GetEnvironmentVariable("ICS_ENABLE_ONLINE_SUPER_CLIENT_CHECK", EnvironmentVariableTarget.User);

            // A false answer without an exception stops here unless online checking is enabled.
            if (canUseOffline && useOnline != "1")
                return false;

            IServiceProtocolFactory factory = new IcsServiceTorvozoProtocolFactory( new DefaultLoggingService() );
            var request = new BooleanFunctionRequest( BooleanFunctionRegistry.DoesUserSupportSuperClient );

            var response = factory.CreateProtocol<BooleanFunctionResponse>().Execute( request );
            // Any status other than Success counts as no access.
            return response.Status != IcsServiceStatus.Success ? false : response.Value;
        }
    }
}
