/*
 * Holds the fixed names, setting path, service name and formula groups read by CoiHandler,
 * WebAppLoader and ProgressMeterHelper, so all of them share one set of values.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BelreVo.BralaFen.CoiHook
{
    static class Constants
    {
        public const string ProductName = "=FDS Autocomplete";
        public const string BrowserApiNamespace = "FDS.Office.Typeahead";
        public const string EnabledSettingPath = @"OfficeSettings/BralaFen";
        public const string EnabledSettingName = "Enable";
        public const string LimaServiceNameForWebApp = "equalsfds-autocomplete";
        public const string ApplicationName = "Microsoft Excel";
        /// <summary>
        /// CoiHandler writes this under EnabledSettingPath and EnabledSettingName when the web-app
        /// load fails or is cancelled.
        /// </summary>
        public const string AutocompleteSettingDisabledValue = "0";
        public const string SendAddress = "SendAddress";
        public const string SendReferenceValues = "SendReferenceValues";
        public const string SetFormulaMode = "SetFormulaMode";

        public static Dictionary<string, object> BrowserState = new Dictionary<string, object>
        {
            {"TOOLBAR", ""},
            {"HIDE_STATUS_BAR", true},
            {"SIZE_TO_CONTENT", true},
            {"USE_BROWSER_TITLE", true},            
            {"AUTHENTICATION_METHOD", "otp"},
            {"SHARE_COMPONENT_ARGS_WITH_POPUPS", true},
            {"MULTI_PROCESS_MODE", true}
        };

        /// <summary>
        /// Keys must match the group names CoiHandler looks up. A formula in no group is rejected
        /// as an invalid COI event. FDSLIVE selects REALTIME mode, and a custom-string formula
        /// selects CUSTOM_NA and gets a quoted custom string as its first argument, so FDSC with
        /// "x" becomes =FDSC("x","AAPL","P").
        /// </summary>
        public static Dictionary<string, string[]> AutoCompleteFdsFormulas = new Dictionary<string, string[]>
                {
                    {"CustomStringFormulas", new string[] {"FDSC", "FDSRC"}},
                    {"RegularFormulas", new string[] {"FDS", "FDSB", "FDSN", "FDSR", "FDSRB", "FDSRN", "FDSRZ", "FDSZ"}},
                    {"RealtimeFormulas", new string[] {"FDSLIVE"}},
                };

        public static readonly char[] TickerDelimiters = { ',', '"', ';' };
    }
}
