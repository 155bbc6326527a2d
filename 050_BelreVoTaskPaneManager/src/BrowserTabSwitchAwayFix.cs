using BelreVo.Platform.Browser;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// The purpose of the BrowserTabSwitchAwayFix is to fix an issue where clicking from
    /// PanelA with a BrowserControl to PanelB causes focus to switch back causing PanelB
    /// to automatically switch back to PanelA.
    /// </summary>
    /// <remarks>
    /// There seems to be a Windows.UI.Xaml.SystemInformation.ActiveKeyOrMouseTimeInCore_Changed event
    /// that will revert the tab selection in PanesControl.sidebarTabs. This seems to be done automatically
    /// by the framework.
    /// TPRD-2134</remarks>
    internal class BrowserTabSwitchAwayFix
    {
        public int FromBrowserTabIndex { get; private set; }
        public int ToTabIndex { get; private set; }

        private IStopWatch _stopWatch;
        private readonly bool ShouldEnableBrowserTabSwitchAwayFix;
        private const double ManualTabSwitchThresholdInMilliseconds = 500.0;

        /// <summary>
        /// Starts idle with -1 indices and no stopwatch; the fix stays off unless the registry
        /// enables it.
        /// </summary>
        public BrowserTabSwitchAwayFix()
            : this(-1, -1, null, RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "EnableBrowserTabSwitchAwayFix", false))
        {
        }

        internal BrowserTabSwitchAwayFix(int fromTabIndex, int toTabIndex, IStopWatch stopWatch, bool shouldEnableFix = false)
        {
            FromBrowserTabIndex = fromTabIndex;
            ToTabIndex = toTabIndex;
            ShouldEnableBrowserTabSwitchAwayFix = shouldEnableFix;

            if (stopWatch != null)
            {
                _stopWatch = stopWatch;
            }
        }

        /// <summary>
        /// Returns true if the show should revert to the previous tab.
        /// </summary>
        public bool HandleTabChangedAndShouldRevert(PaneViewModel fromPane, int fromPaneIndex, int toPaneIndex)
        {
            // An existing monitor is dropped first so a new path can be started in the same call.
            if (ShouldStopMonitoringSavedPath(fromPaneIndex, toPaneIndex))
            {
                TPLogger.Debug($"Stop monitor of previous path from {FromBrowserTabIndex} to {ToTabIndex}");
                FromBrowserTabIndex = -1;
                ToTabIndex = -1;
                _stopWatch = null;
            }
            else if (ShouldRevertTabSelection(fromPaneIndex, toPaneIndex))
            {
                // Returning early keeps the saved path, so a further revert within the window is
                // also caught.
                return true;
            }

            if (ShouldStartMonitoringPath(fromPane, fromPaneIndex, toPaneIndex))
            {
                TPLogger.Debug($"Start monitor of new path from {fromPaneIndex} to {toPaneIndex}");
                FromBrowserTabIndex = fromPaneIndex;
                ToTabIndex = toPaneIndex;
                _stopWatch = StopWatch.StartNew();
            }

            return false;
        }

        internal bool IsMonitoring()
        {
            // -1 marks no saved path, so any index of zero or more means monitoring.
            return FromBrowserTabIndex >= 0;
        }

        private bool ShouldStartMonitoringPath(PaneViewModel fromPane, int fromPaneIndex, int toPaneIndex)
        {
            // Only one path is monitored at a time, and a no-op switch to the same index is
            // ignored.
            if (!ShouldEnableBrowserTabSwitchAwayFix || IsMonitoring() || fromPaneIndex == toPaneIndex)
            {
                return false;
            }

            var hostableControl = fromPane.Pane;
            if (hostableControl == null)
            {
                TPLogger.Debug("Unexpected null fromPane.Pane");
                return false;
            }

            var browserControl = UIHelper.FindVisualChild<BrowserControl>(hostableControl);
            if (browserControl == null)
            {
                // no point in monitoring for Focus issues when a browser control does not exist
                return false;
            }

            TPLogger.Debug("Found browser control");
            return true;
        }

        internal bool ShouldRevertTabSelection(int fromTabIndex, int toTabIndex)
        {
            // toTabIndex == FromBrowserTabIndex to verify a path has been saved
            // toTabIndex == fromTabIndex as an additional check that the new event is the same pair
            // verify the time elapsed is smaller than the threshold to determine the event is a system event
            bool isBrowserFocusIssue = toTabIndex == FromBrowserTabIndex;
            bool areTabsReverted = toTabIndex == fromTabIndex;
            bool isMonitoring = IsMonitoring();
            // IsMonitoring is checked first because the threshold check reads the stopwatch, which
            // is null when idle.
            return isMonitoring
                   && IsWithinSystemEventIssueThreshold()
                   && isBrowserFocusIssue
                   && areTabsReverted;
        }

        internal bool ShouldStopMonitoringSavedPath(int newOriginTabIndex, int newDestinationTabIndex)
        {
            // Each flag is true when the new destination differs from that index; all three
            // together mean an unrelated navigation.
            bool isUserNavigatingTheocopy = newDestinationTabIndex != ToTabIndex;
            bool isUserNavigatingToOriginalOrigin = newDestinationTabIndex != FromBrowserTabIndex;
            bool isFocusIssueJustHappening = newDestinationTabIndex != newOriginTabIndex;
            bool isTheIssueAndNotPath = isUserNavigatingTheocopy
                                        && isUserNavigatingToOriginalOrigin
                                        && isFocusIssueJustHappening;
            // Monitoring also stops once 500 ms have passed, e.g. a switch back after 600 ms
            // counts as a user action, not a revert.
            return IsMonitoring() &&
                   (isTheIssueAndNotPath
                    || !IsWithinSystemEventIssueThreshold());
        }

        internal bool IsWithinSystemEventIssueThreshold()
        {
            var timeInMilliseconds = _stopWatch.ElapsedMilliseconds;
            TPLogger.Debug($"Elapsed time since stopwatch started: {timeInMilliseconds:F4} milliseconds");
            // Anything under 500 ms since the monitored switch is treated as a system event rather
            // than a manual click.
            return timeInMilliseconds < ManualTabSwitchThresholdInMilliseconds;
        }
    }
}
