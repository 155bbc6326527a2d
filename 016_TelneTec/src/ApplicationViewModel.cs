/*
 * Decides which page the update window shows by querying a retirement-check web service once, at
 * construction. GetRetirementCheckUrl fills the placeholder tokens of a URL template with the
 * user's name and serial, config header values, the fendemex32.exe file version and the OS version
 * read from the registry. GetRetirementCheckResult fetches the JSON reply and deserializes it into
 * a RetirementCheckResult. Its Reason property ranks the reply's fields, and the constructor maps
 * that reason onto a page view model assigned to CurrentViewModel. Network failures, non-OK
 * statuses and unparseable or null JSON all collapse to the default result.
 */
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.OnlineComponentsAPI;
using BelreVo.Utilities.Atlas;
using GalaSoft.MvvmLight;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using ViewModelBase = GalaSoft.MvvmLight.ViewModelBase;

namespace TelneTec
{
    public class ApplicationViewModel : ViewModelBase
    {
        #region Private Data Members

        /// <summary>
        /// Shape of the service's JSON reply; Json.NET fills the public properties by name, and a
        /// field missing from the reply stays null, or false for Allow.
        /// </summary>
        private class RetirementCheckResult
        {
            private const string NOT_RETIRED_VALUE = "not_retired";
            private const string RETIRED_VALUE = "retired";

            private const string ALLOWED_VALUE = "allowed";
            private const string DENIED_VALUE = "denied";
            
            #region Public Properties
            public string Status { get; set; }
            public bool Allow { get; set; }
            public string Location { get; set; }
            public string Message { get; set; }
            public string OsVersion { get; set; }

            /// <summary>
            /// Checks run in a fixed order and compare case-insensitively. A denied Location wins
            /// even when Allow is true; next comes a retired OsVersion, then a retired Status, and
            /// these two count only when Allow is false. For example Status "retired", Allow false
            /// and Location "allowed" yield Retired, while the same values with Allow true yield
            /// None.
            /// </summary>
            public UpdateDialogReason Reason
            {
                get
                {
                    if (!string.IsNullOrEmpty(Location) && Location.Equals(DENIED_VALUE, StringComparison.OrdinalIgnoreCase))
                    {
                        return UpdateDialogReason.IpRestricted;
                    }
                    else if (!string.IsNullOrEmpty(OsVersion) && OsVersion.Equals(RETIRED_VALUE, StringComparison.OrdinalIgnoreCase) && !Allow)
                    {
                        return UpdateDialogReason.OsVersionRetired;
                    }
                    else if (!string.IsNullOrEmpty(Status) && Status.Equals(RETIRED_VALUE, StringComparison.OrdinalIgnoreCase) && !Allow)
                    {
                        return UpdateDialogReason.Retired;
                    }
                    else
                    {
                        return UpdateDialogReason.None;
                    }
                }
            }

            #endregion

            #region Methods

            /// <summary>
            /// Values chosen so that Reason evaluates to None; GetRetirementCheckResult returns
            /// this on each of its fallback paths.
            /// </summary>
            public static RetirementCheckResult DefaultResult()
            {
                return new RetirementCheckResult()
                {
                    Status = NOT_RETIRED_VALUE,
                    Allow = true,
                    Location = ALLOWED_VALUE,
                    Message = null,
                    OsVersion = NOT_RETIRED_VALUE
                };
            }
            #endregion
        }

        private enum UpdateDialogReason
        {
            Retired,
            IpRestricted,
            OsVersionRetired,
            None
        }
        
        /// <summary>
        /// Placeholders replaced in the URL template; each must match its spelling in
        /// RETIREMENT_CHECK_FORMAT, or in a registry override, exactly, because replacement is
        /// plain string matching.
        /// </summary>
        private const string USERNAME_TOKEN = "$$USERNAME$$";
        private const string SERIAL_TOKEN = "$$SERIAL_NUMBER$$";
        private const string FRAMEWORK_TOKEN = "$$FRAMEWORK_VERSION$$";
        private const string PACKAGE_VERSION_TOKEN = "$$PACKAGE_VERSION$$";
        private const string BASE_VERSION_TOKEN = "&&BASE_VERSION$$";
        private const string OS_BUILD_NUMBER_TOKEN = "$$OS_BUILD$$";

        private const string WINDOWS_CURRENT_VERSION_KEY = @"HKEY_LOCAL_MACHINE\Software\Microsoft\Windows NT\CurrentVersion";
        
        private GalaSoft.MvvmLight.ViewModelBase _currentPageViewModel;
        /// <summary>
        /// Used when the Update/OCRetirementCheckUrl registry setting is empty or missing.
        /// </summary>
        private static readonly string RETIREMENT_CHECK_FORMAT = "https://dispatcher.example/RetirementCheck.aspx?Username=$$USERNAME$$&Serial=$$SERIAL_NUMBER$$&Framework=$$FRAMEWORK_VERSION$$&Overlay=$$PACKAGE_VERSION$$&BaseVersion=&&BASE_VERSION$$&OSVersion=$$OS_BUILD$$";

        #endregion

        #region Constructors

        public ApplicationViewModel()
        {
            ViewModelBase viewModelToDisplay = null;
            // Runs a blocking network call in the constructor; a WebException gives the default
            // result.
            RetirementCheckResult checkResult = this.GetRetirementCheckResult();
            
            // Retired and OsVersionRetired both open the update dialog, the latter with an
            // explanatory message, while IpRestricted shows the service's own message.
            switch (checkResult.Reason)
            {
                case UpdateDialogReason.Retired:
                    viewModelToDisplay = new UpdateDialogViewModel(this, null);
                    break;
                case UpdateDialogReason.IpRestricted:
                    viewModelToDisplay = new IpRestrictedViewModel(checkResult.Message);
                    break;
                case UpdateDialogReason.OsVersionRetired:
                    viewModelToDisplay = new UpdateDialogViewModel(this, "You are trying to access BelreVo from an unsupported Microsoft Operating System.");
                    break;
                default:
                    break;
            }

            // When no case set a page, including Reason None, the else branch still assigns an
            // IpRestrictedViewModel, which shows the result's Message or, when that is blank, its
            // own default text.
            if (viewModelToDisplay != null)
            {
                this.CurrentViewModel = viewModelToDisplay;
            }
            else
            {
                this.CurrentViewModel = new IpRestrictedViewModel(checkResult.Message);
            }
        }

        #endregion

        #region Public properties
        /// <summary>
        /// Raises the change notification on every set, so a view bound to CurrentViewModel
        /// re-reads it even when the same instance is assigned again.
        /// </summary>
        public GalaSoft.MvvmLight.ViewModelBase CurrentViewModel
        {
            get
            {
                return _currentPageViewModel;
            }
            set
            {
                _currentPageViewModel = value;
                RaisePropertyChanged("CurrentViewModel");
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Builds a four-part Version from the Windows NT CurrentVersion registry values. Missing
        /// numeric values come back as the supplied defaults: -1 for major and minor, 0 for build
        /// and ReleaseId. For example major 10, minor 0, build 19045 and ReleaseId 2009 give
        /// 10.0.19045.2009, which is the string sent as OSVersion.
        /// </summary>
        private static Version GetOSVersion()
        {
            int currentMajor = int.Parse(Registry.GetValue(WINDOWS_CURRENT_VERSION_KEY, "CurrentMajorVersionNumber", -1).ToString());
            int currentMinor = int.Parse(Registry.GetValue(WINDOWS_CURRENT_VERSION_KEY, "CurrentMinorVersionNumber", -1).ToString());
            
            // The dotted CurrentVersion string is split instead, so "6.3" gives major 6 and minor
            // 3; only a part still at -1 is taken from it.
            if (currentMajor == -1 || currentMinor == -1)
            {
                //On Win 10 these versions are make up of the major version + "." + minor version
                //This is the old legacy way to determine the version
                string[] versionParts = ((string)Registry.GetValue(WINDOWS_CURRENT_VERSION_KEY, "CurrentVersion", string.Empty)).Split('.');

                if (currentMajor == -1)
                {
                    currentMajor = int.Parse(versionParts[0]);
                }

                if (currentMinor == -1)
                {
                    currentMinor = int.Parse(versionParts[1]);
                }
            }

            int currentBuildNumber = int.Parse(Registry.GetValue(WINDOWS_CURRENT_VERSION_KEY, "CurrentBuildNumber", 0).ToString());
            int releaseId = int.Parse(Registry.GetValue(WINDOWS_CURRENT_VERSION_KEY, "ReleaseId", 0).ToString());
            
            return new Version(currentMajor, currentMinor, currentBuildNumber, releaseId);
        }

        private Uri GetRetirementCheckUrl()
        {
            string retirementCheckUrlFormat = RegistryHelper.GetRegistryStringSetting("Update", "OCRetirementCheckUrl");
            
            if (string.IsNullOrEmpty(retirementCheckUrlFormat))
            {
                retirementCheckUrlFormat = RETIREMENT_CHECK_FORMAT;
            }

            // Read before the URL is built; when Setup/Installx64 is 1, an Architecture=x64
            // parameter is appended after all tokens have been replaced.
            bool is64Bit = RegistryHelper.GetRegistryIntSetting("Setup", "Installx64", 0) == 1;
            
            BelreVoUserInfoClass userInfoClass = new BelreVoUserInfoClass();
            string username;
            string serial;
            bool hasSerial;
            userInfoClass.EffectiveUserInfo(out username, out serial, out hasSerial);
            
            ConfigFileClass config = new ConfigFileClass();
            config.LoadFromUsersCurrentConfig(true);
            string framework = config.GetHeaderKeyValue("FRAMEWORKVERSION");
            string version = config.GetHeaderKeyValue("VERSION");

            // BaseVersion is the file version of fendemex32.exe in the program directory, whereas
            // Overlay carries the config's VERSION header.
            string currentVersion = FileVersionInfo.GetVersionInfo(Path.Combine(FileLocations.ProgramDir, "fendemex32.exe")).FileVersion;
            Version osVersion = ApplicationViewModel.GetOSVersion();

            // Each Replace touches only its own token, so a template that omits a token simply
            // omits that value from the URL.
            string retirementCheckUrl = retirementCheckUrlFormat.Replace(USERNAME_TOKEN, username)
                .Replace(SERIAL_TOKEN, serial)
                .Replace(FRAMEWORK_TOKEN, framework)
                .Replace(PACKAGE_VERSION_TOKEN, version)
                .Replace(BASE_VERSION_TOKEN, currentVersion)
                .Replace(OS_BUILD_NUMBER_TOKEN, osVersion.ToString());
            
            if (is64Bit)
            {
                retirementCheckUrl += "&Architecture=x64";
            }

            return new Uri(retirementCheckUrl);
        }
        
        private RetirementCheckResult GetRetirementCheckResult()
        {
            // Sets the protocol on the process-wide ServicePointManager, not only for this
            // request, and does so before the request is created.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            HttpWebRequest retirementCheckRequest = (HttpWebRequest)HttpWebRequest.Create(GetRetirementCheckUrl());
            string jsonResponse = string.Empty;
            try
            {
                using (HttpWebResponse response = (HttpWebResponse)retirementCheckRequest.GetResponse())
                {
                    // Any status other than 200 returns the default result, so the application is
                    // not blocked.
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        return RetirementCheckResult.DefaultResult();
                    }

                    using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                    {
                        jsonResponse = reader.ReadToEnd();
                    }
                }
            }
            catch (WebException)
            {
                return RetirementCheckResult.DefaultResult();
            }
            try
            {
                // An empty or literal "null" body deserializes to null, which falls back to the
                // default result.
                return JsonConvert.DeserializeObject<RetirementCheckResult>(jsonResponse) ?? RetirementCheckResult.DefaultResult();
            }
            catch (JsonReaderException)
            {
                // If the error is a JSON parsing error, then we design this in a way that BelreVo is unblocked.
                return RetirementCheckResult.DefaultResult();
            }
        }
        #endregion
    }
}
