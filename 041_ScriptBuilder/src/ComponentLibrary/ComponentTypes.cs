/*
 * Holds the canonic type names of buildable components as string constants, and the private
 * constructor keeps the class from being instantiated.
 */
namespace ScriptBuilder.ComponentLibrary
{
    /// <summary>
    /// This enumeration identifies the types of component that can be built.
    /// Passed as the second argument to the <tt>Component</tt> constructors.
    /// </summary>
    public sealed class ComponentTypes
    {
        /// <summary>
        /// The values are case-sensitive strings that differ from the constant names, so
        /// ALERT_MGR_APP holds "AlertManagerApp" and a comparison must use the value.
        /// </summary>
        public const string ALERT_MGR_APP			= "AlertManagerApp";
        public const string BROWSER_APP				= "BrowserApp";
        public const string CHART_APP				= "ChartApp";
        public const string CONSOLE_APP				= "ConsoleApp";
        public const string DEPTH_QUOTE_APP			= "DepthQuoteApp";
        public const string ERROR_APP				= "ErrorApp";
        public const string FRAME_APP				= "FrameApp";
        public const string FULL_QUOTE_APP			= "FullQuoteApp";
        public const string FUTURES_APP				= "FuturesApp";
        public const string FUTURES_CURVE_APP		= "FuturesCurveApp";
        /// <summary>
        /// Because these are const, each value is copied into the calling code at compile time, so
        /// changing one means the callers must be rebuilt.
        /// </summary>
        public const string GUI_APP					= "GuiApp";
        public const string HTML_APP				= "HTMLApp";
        public const string HTML_REPORT_APP			= "HTMLReportApp";
        public const string NEWS_APP				= "NewsApp";
        public const string OPTIONS_APP				= "OptionsApp";
        public const string PLUGIN_APP				= "PluginApp";
        public const string PORTFOLIO_APP			= "PortfolioApp";
        public const string REPORT_APP				= "ReportApp";
        public const string TIME_AND_SALES_APP		= "TimeAndSalesApp";
        /// <summary>
        /// Acronyms keep their capitals in the values, as in "HTMLApp" and "VWAPMonitorApp".
        /// </summary>
        public const string VWAP_MONITOR_APP		= "VWAPMonitorApp";

        /// <summary>
        /// Hide default constructor
        /// </summary>
        private ComponentTypes()
        {
        }
    }
}
