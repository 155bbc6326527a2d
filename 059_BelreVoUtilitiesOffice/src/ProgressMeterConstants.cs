/*
 * Gathers the names and values used to drive the progress meter. These are its three event names
 * and the property names those events carry, the result codes, and the setting and flag names it
 * reads. The file also holds the default for showing the meter and the feature name that gates it.
 */
namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Defines constant values that are used for the progress meter.
    /// </summary>
    public static class ProgressMeterConstants
    {
        /// <summary>
        /// Codes start at 1, so 0 is not a result. Each PM_RESULT_ name is an alias with the same
        /// value, so Failure and PM_RESULT_FAIL are both 2.
        /// </summary>
        public enum ProgressMeterResult
        {
            Success = 1,
            Failure,
            Cancel,
            PM_RESULT_SUCCESS = Success,
            PM_RESULT_FAIL = Failure,
            PM_RESULT_CANCEL = Cancel,
        }

        public const string ProductName = "ProgressMeter";

        /// <summary>
        /// Built from ProductName, so the values are "ProgressMeter.Start", "ProgressMeter.Update"
        /// and "ProgressMeter.Complete".
        /// </summary>
        public const string StartEventName   = ProductName + ".Start";
        public const string UpdateEventName  = ProductName + ".Update";
        public const string CompleteEventName = ProductName + ".Complete";

        public const string TitlePropName      = "TITLE";
        public const string StatusPropName     = "STATUS";
        public const string IndeterminatePropName = "INDETERMINATE";
        public const string CancelablePropName = "CANCELABLE";
        public const string ForceClosePropName = "FORCE";
        public const string ValuePropName      = "VALUE";
        public const string ResultPropName     = "RESULT";
        public const string WarningPropName    = "WARNING";

        public const string XlLinkKeypath = "Excel Link";
        public const string ShowProgressMeterSetting = "ShowProgressMeter";
        public const string OfficeIntegrationKeypath = "OfficeIntegration";
        public const string LeoLoadedFlag = "LeoXllLoaded";

        /// <summary>
        /// The meter is shown unless a setting says otherwise.
        /// </summary>
        public const bool DefaultShowSetting = true;

        public const string AtlasFeatureName = "CoiProgressMeterRelease";
    }
}
