using Model = BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Logging
{
    /// <summary>
    /// Constant values designed for use for analytics and events inside of the ICS application.
    /// </summary>
    static class LoggingConstants
    {
        /// <summary>
        /// Key identifying the SYVAREL startup event
        /// </summary>
        public static readonly string SyvarelStartupLoggingKey = Model.Logging.LoggingConstants.SyvarelStartupLoggingKey;

        /// <summary>
        /// Key identifying the overall runtime
        /// </summary>
        public static readonly string OverallTime = Model.Logging.LoggingConstants.OverallTime;

        /// <summary>
        /// Measures the amount of time to tag and map the charts for a graph all IDs action.
        /// </summary>
        public static readonly string GraphAllIdsLoggingKey = "GraphAllIds";

        /// <summary>
        /// Key identifying the time taken to switch tabs
        /// </summary>
        public static readonly string TabSwitchLoggingKey = Model.Logging.LoggingConstants.TabSwitchLoggingKey;

        /// <summary>
        /// Key identifying the time taken to get and parse chart data
        /// </summary>
        public static readonly string GetChartDocument = "GetChartDocument";

        /// <summary>
        /// Key identifying an opened chartlist
        /// </summary>
        public static readonly string OpenChartlist = "OpenChartlist";

        /// <summary>
        /// Key identifying an opened styleset
        /// </summary>
        public static readonly string OpenStyleset = "OpenStyleset";

        /// <summary>
        /// Key identifying the time it takes to populate the chart view
        /// </summary>
        public static readonly string OpenDocumentAsyncImpl = "OpenDocumentAsyncImpl";

        /// <summary>
        /// Key identifying the an open chart operation
        /// </summary>
        public static readonly string OpenChart = Model.Logging.LoggingConstants.OpenChart;

        /// <summary>
        /// Key identifying the select pane operation
        /// </summary>
        public static readonly string SelectPane = "SelectPane";

        /// <summary>
        /// Key identifying the populate content operation
        /// </summary>
        public static readonly string PopulateContent = "PopulateContent";

        /// <summary>
        /// Key identifying the enabled state of the ICS ID Manager.
        /// </summary>
        public static readonly string IsEnabled = "Enabled";

        /// <summary>
        /// Key identifying the count of identifiers in the SYVAREL command
        /// </summary>
        public static readonly string IdentifierCount = "Identifiers";

        /// <summary>
        /// Key identifying the Aggregate chart info.
        /// </summary>
        public static readonly string ChartInfo = "ChartInfo";

        /// <summary>
        /// Key identifying the CreateTab operation.
        /// </summary>
        public static readonly string CreateTab = "CreateTab";

        /// <summary>
        /// Key identifying the ActivateTab operation.
        /// </summary>
        public static readonly string ActivateTab = "ActivateTab";

        /// <summary>
        /// Key identifying the Dialog Opening times
        /// </summary>
        public static readonly string DialogOpen = "DialogOpen";

        /// <summary>
        /// Key identifying the content string log. 
        /// </summary>
        public static readonly string ContentString = "Content";

        /// <summary>
        /// Key identifying no operation log item. 
        /// </summary>
        public static readonly string SyvarelNoOp = "SyvarelNoOp";
    }
}
