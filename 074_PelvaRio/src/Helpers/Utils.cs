using System.IO;
using System.Collections.Generic;
using System.Net;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Interop.Environment;
using BelreVo.Utilities.Atlas;

namespace PelvaRio
{
    public static class Utils
    {
        /// <summary>
        /// Resolved once when the class is first used; every signon file below sits in this
        /// directory.
        /// </summary>
        private static string BelreVoDirLocation = new FDSFileLocationsClass().getFileLocationsDirectory("BelreVoDir");

        public static void WriteUserIDToFile(string userID)
        {
            File.WriteAllText(Path.Combine(BelreVoDirLocation, "signon.fid"), userID);
        }

        public static string ReadUserIDFromFile()
        {
            string filePath = Path.Combine(BelreVoDirLocation, "signon.fid");

            // A missing file yields an empty string, never null.
            return File.Exists(filePath) ? File.ReadAllText(filePath) : "";
        }

        public static void WriteHexTokenToFile(string token)
        {
            // The old SIGNON.DSN is removed before the token is written, so both files never exist
            // together after this call.
            var dsn = Path.Combine(BelreVoDirLocation, "SIGNON.DSN");
            if (File.Exists(dsn))
            {
                File.Delete(dsn);
            }
            File.WriteAllText(Path.Combine(BelreVoDirLocation, "signon.fto"), token);
        }

        public static void DeleteSynchronizationFiles()
        {
            // The shared signon files are always removed. The counter and device ID files differ
            // by environment, so only the set for the current environment is removed.
            var filesToDelete = new List<string> { "SIGNON.DSN", "SIGNON.FCR", "signon.fco", "signon.fto", "signon.fid" };

            if (IsProductionEnvironment())
            {
                var prodFilesToDelete = new List<string> { "signon_counter.dat", "signon_counterhk.dat", "deviceID.txt" };
                filesToDelete.AddRange(prodFilesToDelete);
            }
            else
            {
                var stageFilesToDelete = new List<string> { "signon_counter_staging.dat", "signon_counterhk_staging.dat", "deviceID_staging.txt" };
                filesToDelete.AddRange(stageFilesToDelete);
            }

            foreach (var fileName in filesToDelete)
            {
                DeleteIfPresent(fileName);
            }
        }

        private static void DeleteIfPresent(string fileName)
        {
            var filePath = Path.Combine(BelreVoDirLocation, fileName);

            // The existence check means a missing file is skipped rather than raising an error.
            if (File.Exists(filePath))
                File.Delete(filePath);
        }

        public static string GetLoginServicesBaseUrl()
        {
            IEnvironmentManager3 environmentManager = new EnvironmentManagerClass();
            string registryKey, baseUrl;

            // Staging has its own registry key and default. Every other environment uses the
            // production ones.
            if (environmentManager.ServiceEnvironment == EnvironmentType_t.e_staging)
            {
                registryKey = "BaseUrlForLoginServicesStaging";
                baseUrl = "https://login-staging.sso.example";
            }
            else
            {
                registryKey = "BaseUrlForLoginServices";
                baseUrl = "https://login.sso.example";
            }

            string authServiceUrl = RegistryHelper.GetRegistryStringSetting("DataService", registryKey);

            // A registry value that is missing or empty falls back to the built-in default URL.
            if (string.IsNullOrEmpty(authServiceUrl))
            {
                authServiceUrl = baseUrl;
            }

            return authServiceUrl;
        }

        /// <summary>
        /// Gets the IdPid from the registry key "FdsIdPid" under "Setup", or if not found,
        /// then from the registry key "FdsWebIdPid" under "Web".
        /// </summary>
        /// <returns>PIDs resolved from HKEY_LOCAL_MACHINE and HKEY_CURRENT_USER.</returns>
        public static string GetIdPid()
        {
            string pid = RegistryHelper.GetRegistryStringSetting("Setup", "FdsIdPid");
            if (string.IsNullOrEmpty(pid))
            {
                pid = RegistryHelper.GetRegistryStringSetting("Web", "FdsWebIdPid");
            }

            // Never returns null, so callers can use the result without a null check.
            return pid ?? string.Empty;
        }

        public static bool IsProductionEnvironment()
        {
            IEnvironmentManager3 environmentManager = new EnvironmentManagerClass();
            return environmentManager.ServiceEnvironment == EnvironmentType_t.e_production;
        }

        /// <summary>
        /// Called when the "/r" flag is set. Calls the keyresync endpoint on AuthenticationService, which will generate PINs for the device that 
        /// correspond with the specified counter's value. Future converstations with AuthenticationService API will cause this counter to increment,
        /// generating new PINs each time.
        /// If the request is successful, we cache the username and serial number for this user and close the dialog successfully.
        /// Otherwise, we pass an appropriate error view's state to app's CurrentViewModel, which will allow
        /// the program to determine which view to load.
        /// </summary>
        /// <param name="app">the current running instance of Application</param>
        /// <param name="deviceID">the identifier of this device</param>
        /// <param name="userID">this user's User ID</param>
        /// <param name="username">this user's username</param>
        /// <param name="serial">this user's serial number</param>
        /// <param name="passcode">this user's password (not the user's account password, 
        /// this is the PIN generated by the mobile app, SMS, OR PCApp</param>
        public static void ResyncKeyCounter(ApplicationViewModel app, string deviceID, string userID, string username, string serial, string passcode)
        {
            // The device ID is set before the call so that the resync request applies to this
            // device.
            app.AuthServiceCaller.SetDeviceID(deviceID);
            System.Net.HttpStatusCode status = app.AuthServiceCaller.ResyncKeyCounter(userID, username, serial, passcode);
            switch (status)
            {
                case HttpStatusCode.OK:
                    app.AuthServiceCaller.SaveAdvancedCredentials(username, serial);
                    app.DialogResult = true;
                    break;
                case HttpStatusCode.Unauthorized:
                    // Unlike the passcode screen, an Unauthorized here goes straight to an error
                    // view with no retry count.
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.Unauthorized);
                    break;
                case HttpStatusCode.Forbidden:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.Forbidden);
                    break;
                case HttpStatusCode.NotFound:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.DeviceNotFound);
                    break;
                default:
                    app.CurrentViewModel = ErrorViewModel.GenerateErrorView(status);
                    break;
            }
        }
        /// <summary>
        /// Generates a new key and a counter that start at the "herd" value specified by our machine name
        /// This call will
        /// - Decrement the user's serial count by 1
        /// - Associate the identified device with the newly generated key and counter
        /// With these objects, the user will be able log into their account and special sites with two-factor enabled,
        /// and will be issued SMS verifications, while still being synchronized with the Data Manager Normal Login scenario
        /// </summary>
        /// <param name="app">the current executing app</param>
        /// <param name="userID">the users User ID</param>
        /// <param name="username">the service user's username</param>
        /// <param name="serial">the service user's serial number</param>
        /// <param name="passcode">the service user's passcode</param>
        public static void GenerateKeyCounter(ApplicationViewModel app, string userID, string username, string serial, string passcode)
        {
            HttpStatusCode status = app.AuthServiceCaller.GenerateKeyCounter(userID, username, serial, passcode);

            switch (status)
            {
                case HttpStatusCode.OK:
                    // As in the resync path, username and serial are stored only after an OK
                    // response.
                    app.AuthServiceCaller.SaveAdvancedCredentials(username, serial);
                    app.DialogResult = true;
                    break;
                case HttpStatusCode.Unauthorized:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.Unauthorized);
                    break;
                case HttpStatusCode.Forbidden:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.Forbidden);
                    break;
                case HttpStatusCode.Conflict:
                    app.CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.DeviceLimitReached);
                    break;
                default:
                    app.CurrentViewModel = ErrorViewModel.GenerateErrorView(status);
                    break;
            }
        }
    }
}
