/*
 * Holds the settings for one browser instance as named, typed values read from an
 * application-state dictionary. Each setting is a static key object whose kind (string, bool or
 * object) decides how KeyManager converts the incoming value. The public constructor first writes
 * a default for every key, then overlays the values found in the app state, then splits three
 * comma- or space-separated strings into collections. Properties read single keys back,
 * GetFullAppURL joins the URL and query string, CreatePopupConfiguration derives a configuration
 * for a popup, and enumerating yields every key name with its current value.
 */
namespace BelreVo.Platform.Browser.Settings {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

    using BelreVo.Interop.BrowserMp;
    using BelreVo.Utilities.Atlas;
    using Belrevo.Platform.Browser.Settings;

    using Newtonsoft.Json.Linq;

    public class BrowserConfiguration : IEnumerable<KeyValuePair<string, object>> {
        /// <summary>
        /// Read once per instance from a registry setting, and any value above zero turns it on. It
        /// is not held in the key manager, so it is neither enumerated nor taken from the app
        /// state.
        /// </summary>
        public readonly bool EnableDevOptions = RegistryHelper.GetRegistryIntSetting("Marquee", "EnableBrowserDevOptions") > 0;
            
        /// <summary>
        /// Each name below is the exact app-state entry that UpdateFromAppState looks up.
        /// KeyManager matches these instances by reference, so reads and writes must use these
        /// static fields rather than new keys with the same name.
        /// </summary>
        private static readonly StringKey URL_KEY                       = new StringKey("URL");
        private static readonly StringKey POST_PARAMS_KEY               = new StringKey("POST_PARAMS");
        private static readonly StringKey QUERY_STRING_KEY              = new StringKey("QUERY_STRING");
        private static readonly StringKey APP_LOG_STAMP_KEY             = new StringKey("APP_LOG_STAMP");
        private static readonly StringKey REFRESH_CMD_TYPE_KEY          = new StringKey("REFRESH_CMD_TYPE");
        private static readonly StringKey REFRESH_PREFIX_KEY            = new StringKey("REFRESH_PREFIX");
        private static readonly StringKey REFRESH_SUFFIX_KEY            = new StringKey("REFRESH_SUFFIX");
        private static readonly StringKey AUTHORIZATION_HEADER_KEY      = new StringKey("AUTHORIZATION_HEADER");
        private static readonly StringKey AUTHENTICATION_METHOD_KEY     = new StringKey("AUTHENTICATION_METHOD");
        private static readonly BoolKey USE_BROWSER_TITLE_KEY           = new BoolKey("USE_BROWSER_TITLE");
        private static readonly StringKey TOOLBAR_KEY                   = new StringKey("TOOLBAR");
        private static readonly BoolKey SUPPORTS_MULTIPLE_IDS_KEY       = new BoolKey("SUPPORTS_MULTIPLE_IDS");
        private static readonly BoolKey DISABLE_JAVASCRIPT_API_KEY      = new BoolKey("DISABLE_JAVASCRIPT_API");
        private static readonly ObjectKey POPUP_AXOBJECT_KEY            = new ObjectKey("POPUP_AXOBJECT");
        private static readonly BoolKey SHARE_COMPONENT_ARGS_WITH_POPUPS_KEY = new BoolKey("SHARE_COMPONENT_ARGS_WITH_POPUPS");
        private static readonly BoolKey HIDE_STATUS_BAR_KEY             = new BoolKey("HIDE_STATUS_BAR");
        private static readonly StringKey AUTO_LAUNCH_EXTENSIONS_KEY    = new StringKey("AUTO_LAUNCH_EXTENSIONS");
        private static readonly StringKey DISALLOWED_FOCUS_SOURCES_KEY  = new StringKey("DISALLOWED_FOCUS_SOURCES");
        private static readonly BoolKey SIZE_TO_CONTENT_KEY             = new BoolKey("SIZE_TO_CONTENT");
        private static readonly StringKey ID_BROADCAST_BLACKLIST_KEY    = new StringKey("ID_BROADCAST_BLACKLIST");
        private static readonly StringKey SERVICE_NAME_KEY              = new StringKey("SERVICE_NAME");
        private static readonly StringKey SERVICE_LOCATION_KEY          = new StringKey("SERVICE_LOCATION");
        private static readonly BoolKey DISABLE_FIND_FEATURE_KEY        = new BoolKey("DISABLE_FIND_FEATURE");
        private static readonly BoolKey DISABLE_ERROR_PAGES_KEY         = new BoolKey("DISABLE_ERROR_PAGES");
        private static readonly StringKey HEADERS_KEY                   = new StringKey("HEADERS");
        private static readonly BoolKey MULTI_PROCESS_MODE_KEY          = new BoolKey("MULTI_PROCESS_MODE");
        private static readonly StringKey DISPLAY_NAME_KEY              = new StringKey("DisplayName");
        private static readonly StringKey SYVAREL_CMD_KEY                 = new StringKey("FDSUPCMD");
        private static readonly BoolKey TRACK_URL_CHANGES_KEY           = new BoolKey("TRACK_URL_CHANGES");


        /// <summary>
        /// These three collections start empty. Only the public constructor refills them from the
        /// key manager, so a configuration made by the parameterless constructor keeps them empty,
        /// and Update does not rebuild them.
        /// </summary>
        private readonly List<string> autoLaunchExtensions = new List<string>();
        private readonly List<string> disallowedFocusSources = new List<string>();
        private readonly HashSet<string> idBroadcastBlacklist = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Holds every setting value. All properties except the three collections and
        /// EnableDevOptions read from it.
        /// </summary>
        private readonly KeyManager keyManager = new KeyManager();

        /// <summary>
        /// SetDefaults must run before Update. UpdateFromAppState only changes keys already
        /// present, so without defaults no app-state value would be taken and every getter would
        /// fail on a missing key.
        /// </summary>
        public BrowserConfiguration(IDictionary<string, object> appState) {
            this.SetDefaults();
            this.Update(appState);

            // Splits on spaces and commas and drops empty pieces. For example, "a, b,,c" gives [a,
            // b, c], and the default empty string gives an empty list.
            this.autoLaunchExtensions = 
                this.keyManager.GetValue(BrowserConfiguration.AUTO_LAUNCH_EXTENSIONS_KEY).Split(
                    new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).ToList();

            this.disallowedFocusSources =
                this.keyManager.GetValue(BrowserConfiguration.DISALLOWED_FOCUS_SOURCES_KEY).Split(
                    new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).ToList();

            // Blacklist lookups ignore case, so "Abc" and "abc" count as one entry.
            this.idBroadcastBlacklist = new HashSet<string>(
                this.keyManager.GetValue(BrowserConfiguration.ID_BROADCAST_BLACKLIST_KEY)
                .Split(new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries), StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Used for popups. The key dictionary and the three collections are new instances, so
        /// changing the copy leaves the source unchanged, though stored values such as a popup
        /// object are shared references.
        /// </summary>
        private BrowserConfiguration(BrowserConfiguration other) {
            this.keyManager = new KeyManager(other.keyManager);
            this.autoLaunchExtensions = new List<string>(other.autoLaunchExtensions);
            this.disallowedFocusSources = new List<string>(other.disallowedFocusSources);
            this.idBroadcastBlacklist = new HashSet<string>(other.idBroadcastBlacklist, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Sets defaults only. No app state is read and the three collections stay empty.
        /// </summary>
        private BrowserConfiguration() {
            this.SetDefaults();
        }

        /// <summary>
        /// When ShareComponentArgsWithPopups is false, the popup gets only defaults, not this
        /// instance's URL, headers or other app-state values. Either way it records the popup
        /// object, which makes IsPopup true for a non-null popup, and it forces UseBrowserTitle on.
        /// </summary>
        public BrowserConfiguration CreatePopupConfiguration(object popup) {
            var config = this.ShareComponentArgsWithPopups ? new BrowserConfiguration(this) : new BrowserConfiguration();
            config.keyManager.SetKey(BrowserConfiguration.POPUP_AXOBJECT_KEY, popup);
            config.keyManager.SetKey(BrowserConfiguration.USE_BROWSER_TITLE_KEY, true);

            return config;
        }

        /// <summary>
        /// Every key is written here, which both sets its starting value and registers it for
        /// UpdateFromAppState. A key left out of this list could never be loaded, and reading it
        /// would throw.
        /// </summary>
        private void SetDefaults() {
            this.keyManager.SetKey(BrowserConfiguration.URL_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.POST_PARAMS_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.QUERY_STRING_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.APP_LOG_STAMP_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.REFRESH_CMD_TYPE_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.REFRESH_PREFIX_KEY, null);
            this.keyManager.SetKey(BrowserConfiguration.REFRESH_SUFFIX_KEY, null);
            this.keyManager.SetKey(BrowserConfiguration.AUTHORIZATION_HEADER_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.AUTHENTICATION_METHOD_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.USE_BROWSER_TITLE_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.TOOLBAR_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.SUPPORTS_MULTIPLE_IDS_KEY, true);
            this.keyManager.SetKey(BrowserConfiguration.DISABLE_JAVASCRIPT_API_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.POPUP_AXOBJECT_KEY, null);
            this.keyManager.SetKey(BrowserConfiguration.SHARE_COMPONENT_ARGS_WITH_POPUPS_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.HIDE_STATUS_BAR_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.AUTO_LAUNCH_EXTENSIONS_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.DISALLOWED_FOCUS_SOURCES_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.SIZE_TO_CONTENT_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.ID_BROADCAST_BLACKLIST_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.SERVICE_NAME_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.SERVICE_LOCATION_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.DISABLE_FIND_FEATURE_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.DISABLE_ERROR_PAGES_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.HEADERS_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.MULTI_PROCESS_MODE_KEY, false);
            this.keyManager.SetKey(BrowserConfiguration.DISPLAY_NAME_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.SYVAREL_CMD_KEY, String.Empty);
            this.keyManager.SetKey(BrowserConfiguration.TRACK_URL_CHANGES_KEY, false);
        }

        /// <summary>
        /// Can be called again later. It overwrites matching keys only and leaves keys absent from
        /// appState at their current values.
        /// </summary>
        public void Update(IDictionary<string, object> appState) {
            this.keyManager.UpdateFromAppState(appState);
        }

        #region Properties

        #region App States

        public string AppLogStamp {
            get { return this.keyManager.GetValue(BrowserConfiguration.APP_LOG_STAMP_KEY); }
        }

        public string AppPostParam {
            get { return this.keyManager.GetValue(BrowserConfiguration.POST_PARAMS_KEY); }
        }

        public string AppQueryString {
            get { return this.keyManager.GetValue(BrowserConfiguration.QUERY_STRING_KEY); }
        }

        public string Headers {
            get { return this.keyManager.GetValue(BrowserConfiguration.HEADERS_KEY); }
        }

        public AuthType AuthenticationMethod {
            get {
                string authMethodString = this.keyManager.GetValue(BrowserConfiguration.AUTHENTICATION_METHOD_KEY);

                // Matching ignores case: "OTP" maps to OTP and "Basic" to basic; anything else,
                // including an empty string, falls back to AUTH_NONE, where the browser adds no sign-in
                // of its own (Kerberos).
                switch (authMethodString.ToLower()) {
                    case "otp": return AuthType.AUTH_OTP;
                    case "basic": return AuthType.AUTH_BASIC;
                    default: return AuthType.AUTH_NONE;
                }
            }
        }

        public string AuthorizationHeader {
            get { return this.keyManager.GetValue(BrowserConfiguration.AUTHORIZATION_HEADER_KEY); }
        }

        public bool DisableJavascriptApi {
            // Bool getters unbox the stored value. BoolKey conversion and the bool defaults keep
            // it a bool.
            get { return this.keyManager.GetValue(BrowserConfiguration.DISABLE_JAVASCRIPT_API_KEY); }
        }

        public bool DisableFindFeature {
            get { return this.keyManager.GetValue(BrowserConfiguration.DISABLE_FIND_FEATURE_KEY); }
        }

        public bool DisableErrorPages {
            get { return this.keyManager.GetValue(BrowserConfiguration.DISABLE_ERROR_PAGES_KEY); }
        }

        /// <summary>
        /// True exactly when a non-null popup object was stored, either through
        /// CreatePopupConfiguration or through an app-state entry under the popup key.
        /// </summary>
        public bool IsPopup {
            get { return this.PopupAxObject != null; }
        }

        public object PopupAxObject {
            get { return this.keyManager.GetValue(BrowserConfiguration.POPUP_AXOBJECT_KEY); }
        }

        public bool ShareComponentArgsWithPopups {
            get { return this.keyManager.GetValue(BrowserConfiguration.SHARE_COMPONENT_ARGS_WITH_POPUPS_KEY); }
        }

        public string RefreshCmdType {
            get { return this.keyManager.GetValue(BrowserConfiguration.REFRESH_CMD_TYPE_KEY); }
        }

        public string RefreshCmdPrefix {
            // Defaults to null rather than an empty string. An app-state value, even null, passes
            // through Convert.ToString and becomes a string.
            get { return this.keyManager.GetValue(BrowserConfiguration.REFRESH_PREFIX_KEY); }
        }

        public string RefreshCmdSuffix {
            get { return this.keyManager.GetValue(BrowserConfiguration.REFRESH_SUFFIX_KEY); }
        }

        public bool SupportsMultipleIds {
            get { return this.keyManager.GetValue(BrowserConfiguration.SUPPORTS_MULTIPLE_IDS_KEY); }
        }

        public string Toolbar {
            get { return this.keyManager.GetValue(BrowserConfiguration.TOOLBAR_KEY); }
        }

        public string Url {
            get { return this.keyManager.GetValue(BrowserConfiguration.URL_KEY); }
        }

        public bool UseBrowserTitle {
            get { return this.keyManager.GetValue(BrowserConfiguration.USE_BROWSER_TITLE_KEY); }
        }

        public bool HideStatusBar {
            get { return this.keyManager.GetValue(BrowserConfiguration.HIDE_STATUS_BAR_KEY); }
        }

        /// <summary>
        /// Returns the live list built at construction, not a copy, so callers that modify it
        /// change this configuration.
        /// </summary>
        public List<string> AutoLaunchExtensions {
            get { return this.autoLaunchExtensions; }
        }

        public List<string> DisallowedFocusSources {
            get { return this.disallowedFocusSources; }
        }

        public HashSet<string> IdBroadcastBlacklist {
            get { return this.idBroadcastBlacklist; }
        }

        public string ServiceName {
            get { return this.keyManager.GetValue(BrowserConfiguration.SERVICE_NAME_KEY); }
        }

        public bool TrackUrlChanges {
            get { return this.keyManager.GetValue(BrowserConfiguration.TRACK_URL_CHANGES_KEY); }
        }

        public string ServiceLocation {
            get { return this.keyManager.GetValue(BrowserConfiguration.SERVICE_LOCATION_KEY); }
        }

        public bool SizeToContent {
            get { return this.keyManager.GetValue(BrowserConfiguration.SIZE_TO_CONTENT_KEY); }
        }

        public string DisplayName {
            get { return this.keyManager.GetValue(BrowserConfiguration.DISPLAY_NAME_KEY); }
        }

        public string SyvaRelLinkName {
            get { return this.keyManager.GetValue(BrowserConfiguration.SYVAREL_CMD_KEY); }
        }
        #endregion
        #endregion

        public string GetFullAppURL() {
            StringBuilder sb = new StringBuilder();
            sb.Append(this.Url);

            string queryString = this.AppQueryString;

            if (string.IsNullOrEmpty(queryString) == false) {
                // "append" or "concat" if appropriate
                if (this.Url.Contains('?')) {
                    sb.Append("&");
                }
                else if (queryString.StartsWith("?") == false) {
                    sb.Append("?");
                }

                sb.Append(queryString);
            }

            return sb.ToString();
        }

        #region IEnumerable overrides

        /// <summary>
        /// Yields a name-to-value snapshot built by KeyManager, so changes made during enumeration
        /// do not appear in it.
        /// </summary>
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() {
            return this.keyManager.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
            return this.GetEnumerator();
        }
        #endregion
    }
}
