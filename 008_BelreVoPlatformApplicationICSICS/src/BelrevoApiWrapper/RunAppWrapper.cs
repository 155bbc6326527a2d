/*
 * Wraps the BelreVo COM API used by the ICS data fetcher. HasCAccessCode and RunIcsService each
 * call GetFdsApi for a fresh IBelreVo2 on every call. GetFdsApi creates the API object, puts it
 * into Interactive Charting mode and brings it online, then passes it to FdsApiChanged.
 * FdsApiChanged grants foreground-window rights to the process whose pid PeekFENDEMEX reports. Two
 * COM error codes are retried there. IsOnline builds its own API object and reads its status
 * without bringing it online. The only state shared across calls is the static logger and the
 * lazily read retry count.
 */
using System;
using log4net;
using System.Runtime.InteropServices;
using BelreVo.Interop.BelreVo_API;
using static System.Environment;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper {
    internal class RunAppWrapper : IRunAppWrapper {
        private const string IcsServiceAppName = "ICS Service";
        private const string CAccessFuncDefinition = "FUNCTION=CACCESS";
        private const string CAccessCodeDefinitionFormat = "CODE={0}";
        private const string HasCAccessCodeResponse = "_YES";
        private const string MacroFunctionsAppName = "Macro Functions";
        private const string GetFdsApiMaxAttemptsEnviroVar = "ICS_ONLINE_RETRIES";
        /// <summary>
        /// GetFdsApi logs and retries only on these two COM error codes; it rethrows any other
        /// COMException.
        /// </summary>
        private const int WbemENotFoundCOMExceptionErrorCode = -2147217406;
        private const int WbemEProviderFailureErrorCode = -2147217404;
        private static ILog Log = LogManager.GetLogger(typeof(RunAppWrapper));

        /// <summary>
        /// Builds the argument pair {"FUNCTION=CACCESS", "CODE=&lt;code&gt;"}, so code "X1" becomes
        /// "CODE=X1", and runs the Macro Functions app with it.
        /// </summary>
        public bool HasCAccessCode(string code) {
            var functionCode = new object[] {
                CAccessFuncDefinition, string.Format(CAccessCodeDefinitionFormat, code)
            };

            var fdsApi = GetFdsApi();
            if (fdsApi == null) {
                return false;
            }
            // A reply that is not a string becomes null through "as", so the comparison below
            // yields false.
            var cmdString = fdsApi.RunApplication(MacroFunctionsAppName, ref functionCode) as string;
            return HasCAccessCodeResponse == cmdString;
        }

        public object RunIcsService(ref object[] argsArray) {
            // Without an IBelreVo2 there is no reply; the caller reports a null reply as a failure.
            return GetFdsApi()?.RunApplication(IcsServiceAppName, ref argsArray);
        }

        public bool IsOnline() {
            try {
                // A COMException from binding the moniker, creating the object or reading IsOnline
                // is logged at debug level and reported as offline.
                Marshal.BindToMoniker("BelreVo.Instance:BelreVo.BelreVo_API.1");

                var fdsApi = new BelreVo_APIClass();
                fdsApi.Internal("Interactive Charting");
                return fdsApi.IsOnline;
            } catch (COMException ex) {
                Log.Debug("FENDEMEX could not be detected", ex);
                return false;
            }
        }

        /// <summary>
        ///     Gets the IBelreVo2 object that we'll use(that is if available) to run the ICS Service fds app.
        ///     The first time through we'll get the FDS API Online the call.
        /// </summary>
        /// <returns>
        ///     The IBelreVo2 object that's used when making backend api calls.
        /// </returns>
        private static IBelreVo2 GetFdsApi() {
            // With a retry count of zero or less the loop never runs and null is returned.
            IBelreVo2 fdsapi = null;
            var numberOfRetries = NumberOfRetries.Value;

            // With the default of 2 attempts, two failures with a listed code log "retries left:
            // 1" and then "retries left: 0".
            for (var i = 0; i < numberOfRetries; ++i) {
                try {
                    fdsapi = new BelreVo_APIClass();
                    ((IBelreVoAPIInternal) fdsapi).Internal("Interactive Charting");
                    fdsapi.GetOnline();
                    // Reached only after GetOnline succeeds, so foreground rights are granted once
                    // per successful attempt, just before the loop exits.
                    FdsApiChanged(fdsapi);
                    break;
                } catch (COMException ex) {
                    if (ex.ErrorCode == WbemENotFoundCOMExceptionErrorCode || ex.ErrorCode == WbemEProviderFailureErrorCode) {
                        Log.Error($"Could not get IBelreVo2. Number of retries left: {numberOfRetries - i - 1}");
                    } else {
                        throw;
                    }
                }
            }

            return fdsapi;
        }

        /// <summary>
        /// P/Invoke to the Win32 call that allows the given process to bring its window to the
        /// foreground.
        /// </summary>
        private static class User32 {
            [DllImport("user32.dll")]
            public static extern bool AllowSetForegroundWindow(uint pid);
        }

        private static void FdsApiChanged(IBelreVo2 fdsapi) {
            var fendemexPid = GetFendemexPid(fdsapi);
            if (fendemexPid != 0) {
                // A pid of 0 means the PeekFENDEMEX reply was unusable, so no foreground rights are
                // granted.
                User32.AllowSetForegroundWindow(fendemexPid);
            }
        }

        /// <summary>
        /// Only a boxed uint yields a pid; a boxed int, a string or null all give 0.
        /// </summary>
        private static uint GetFendemexPid(IBelreVo2 fdsapi) {
            return (fdsapi.PeekFENDEMEX("<pid/>") as uint?) ?? 0;
        }

        /// <summary>
        /// Reads the user-level ICS_ONLINE_RETRIES variable once per process; a missing or
        /// non-numeric value gives 2, and later changes to the variable are ignored.
        /// </summary>
        private static readonly Lazy<int> NumberOfRetries = new Lazy<int>(() => {
            return int.TryParse(GetEnvironmentVariable(GetFdsApiMaxAttemptsEnviroVar, EnvironmentVariableTarget.User), out var numRetries)
                ? numRetries
                : 2;
        });
    }
}
