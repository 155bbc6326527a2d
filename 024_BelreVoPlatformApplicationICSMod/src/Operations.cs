using System;
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Specifies the messaging behavior of <see cref="ICoordinator.ScheduleOperation(System.Action, OperationBehavior, string)"/>
    /// </summary>
    [Flags]
    public enum OperationBehavior
    {
        /// <summary>
        /// Members are single bits (1, 2, 4 and 16) and combine with |. For example, LongRunning |
        /// RequiresRedraw is 5. No member uses 8. HasFlag(None) is always true, so test for None
        /// with == instead.
        /// </summary>
        None = 0,

        /// <summary>
        /// Specifies that the related operation may take long to complete, so should be messaged appropriately to users.
        /// </summary>
        LongRunning = 1 << 0,

        /// <summary>
        /// Specifies that the state of whether the related operation occurred should always be considered volatile, and not
        /// saved in the state even if it is set.
        /// </summary>
        StateVolatile = 1 << 1,

        /// <summary>
        /// Specifies that the related operation modifies the chart and its side effects should be messaged appropriately to users
        /// before execution.
        /// </summary>
        RequiresRedraw = 1 << 2,

        /// <summary>
        /// Specifies that the related operation will pass through an unavoidable state in which the chart DisplayElements collection count is zero
        /// at some point, usually because data loading is required. This was a displayelements count decrease. This signals to all subscribing
        /// controllers that it should suppress converting that into possibly resizing the chart (ie. equalizing the heights of the subplots)
        /// if possible. This was the solution to the jank associated with hiding the chart with a grey overlay and when it was reappearing the subplots
        /// were resized
        /// </summary>
        ResetsChart = 1 << 4
    }

    /// <summary>
    /// Contains constants associated with operations that involve multiple steps.
    /// </summary>
    public static class Operations
    {
        /// <summary>
        /// These are const, so callers in other assemblies compile the string values in. Changing a
        /// value means rebuilding those assemblies as well.
        /// </summary>
        public const string SettingCurrency = "Setting Currency";
        public const string SettingSyncMode = "Setting Sync Mode";
        public const string SettingDataMode = "Setting Data Mode";
        public const string SettingCompBenchmark = "Setting Comparison Benchmark";
        public const string RemovingCompSeries = "Removing Comparison Series";
        public const string SettingRelativeBenchmark = "Setting Relative Benchmark";
        public const string SettingPeriod = "Setting Period";
        public const string ProcessingAdapter = "Processing Adapter";
        public const string ForceUpdate = "Force Update";
        public const string SettingFrequency = "Setting Frequency";
        public const string NewChart = "New Chart";
        public const string OpenChart = "Open Chart";
        public const string AddSeries = "Add Series";
        public const string SaveChartAs = "Save Chart As";
        public const string SaveChart = "Save Chart";
        public const string EnablingGraphAllMode = "Enabling Graph All Identifiers";
        public const string DisablingGraphAllMode = "Disabling Graph All Identifiers";
        public const string UpdatingChart = "Updating Chart";
        public const string SettingLinePosition = "Setting Line Position";
        public const string ChangingReferenceLineParent = "Change Reference Line Parent";

    }
}
