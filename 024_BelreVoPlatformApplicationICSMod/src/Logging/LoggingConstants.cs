using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    public static class LoggingConstants
    {
        /// <summary>
        /// Logging key for when we have to wait for the ICS App to be fully initialized
        /// </summary>
        public static readonly string SyvarelStartupLoggingKey = Core.Logging.LoggingConstants.SyvarelStartupLoggingKey;

        /// <summary>
        /// Key for overall loading time.
        /// </summary>
        public static readonly string OverallTime = "OverallTime";

        /// <summary>
        /// Key for tab switching.
        /// </summary>
        public static readonly string TabSwitchLoggingKey = "TabSwitch";

        /// <summary>
        /// Key for OpenChart
        /// </summary>
        public static readonly string OpenChart = "OpenChart";

        /// <summary>
        /// Key for logging ref count changes
        /// </summary>
        public static readonly string RefCountIncrements = "RefCountIncrements";

        /// <summary>
        /// Entry key recorded, with the value true, when a timed task fails.
        /// </summary>
        public static readonly string TaskFailedString = "TaskFailed";

        public static readonly string OpenDocumentByFilePath = "OpenDocumentByFilePath";
        public static readonly string GetDocument = "GetDocument";
        public static readonly string OpenDocumentImpl = "OpenDocumentImpl";
        /// <summary>
        /// The field name and its string value differ in spelling, so searching for the value will
        /// not find the field name.
        /// </summary>
        public static readonly string FetchCharthDocument = "FetchChartDocument";

        public static readonly string ChartUpdate = "ChartUpdate";
        public static readonly string ChartUpdateFqlFetch = "ChartUpdateFqlFetch";
        public static readonly string ChartBuildChart = "ChartBuildChart";

        public static readonly string ApplicationState = "ApplicationState";
        public static readonly string CreateOrLoadChart = "CreateOrLoadChart";

        /// <summary>
        /// Maps chart behavior names to the chart type names used for logging. Several behaviors
        /// share the Price type.
        /// </summary>
        public static readonly Dictionary<string, string> ChartTypeBehaviorToChartTypeDictionary =
            new Dictionary<string, string>()
            { 
                { "Historical", "Generic Time Series"},
                { "Price", "Price" },
                { "SpreadChart", "Spread" },
                { "YieldCurveBehavior", "Yield Curve" },
                { "IntradayPrice", "Price" },
                { "Valuation", "Price Impact" },
                { "Intraday", "Price" },
            };

        public static readonly string UsageLogging = "UsageLogging";
    }
}
