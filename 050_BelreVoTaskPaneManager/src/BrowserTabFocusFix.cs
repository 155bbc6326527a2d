using System.Linq;
using BelreVo.Platform.Browser;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Troubleshooting Pane PQD hotkeys are not working anymore after it's loaded.
    /// TPRD-1548 is to reintroduce the Troubleshooting Pane into the Sidebar.
    /// TSCRM-194 – Identified the issue was due to focus being lost when loading certain panes.
    /// </summary>
    internal class BrowserTabFocusFix
    {
        private PanesControl _panesControl;
        private System.Windows.Controls.TabControl _sidebarTabs;
        private readonly bool _shouldDisableFix;

        public BrowserTabFocusFix(PanesControl panesControl, System.Windows.Controls.TabControl tabs)
        {
            // When disabled, the control and tabs are never stored, so MaybeClearFocus must return
            // before touching them.
            _shouldDisableFix = RegistryHelper.GetRegistryBoolSetting(
                "OfficeIntegration",
                "DisableBrowserTabFocusFix",
                false);
            if (!_shouldDisableFix)
            {
                _panesControl = panesControl;
                _sidebarTabs = tabs;
            }
        }

        /// <summary>
        /// Examines the various contributing factors for focus to be lost when switching tabs,
        /// then optionally clears focus
        /// </summary>
        /// <param name="sourcePane">The sidebar view model associated with the tab being navigated from</param>
        /// <param name="destinationPane">The sidebar pane view model for the destination tab</param>
        public void MaybeClearFocus(
            PaneViewModel sourcePane,
            PaneViewModel destinationPane)
        {
            try
            {
                if (_shouldDisableFix)
                {
                    return;
                }

                var inputFocusScope = System.Windows.Input.FocusManager.GetFocusScope(_panesControl);
                var inputFocusedElement = System.Windows.Input.FocusManager.GetFocusedElement(inputFocusScope);

                var keyboard = System.Windows.Input.Keyboard.FocusedElement;

                // Leaving a browser pane always clears focus and returns, so the first-load check
                // below only runs for non-browser sources.
                if (IsBrowserPane(sourcePane))
                {
                   ClearFocus(inputFocusScope, "Source pane has browser");
                   return;
                }

                // A destination that has never been selected before is loading for the first time,
                // which also gets focus cleared.
                if (!destinationPane.Pane.IsPaneEverSelected)
                {
                   ClearFocus(inputFocusScope, $"Destination pane ({destinationPane.ID}) loading for the first time");
                }
            }
            catch (System.Exception e)
            {
                TPLogger.Error($"Error deploying browser focus fix: {e.Message}");
            }
        }

        private void ClearFocus(System.Windows.DependencyObject focusScope, string reason)
        {
            // Clears the logical focus within the scope only; keyboard focus is not set here.
            System.Windows.Input.FocusManager.SetFocusedElement(focusScope, null);
        }

        private static bool IsBrowserPane(PaneViewModel paneViewModel)
        {
            var hostableControl = paneViewModel.Pane;
            if (hostableControl == null)
            {
                return false;
            }

            // A browser pane is any pane whose visual tree contains a BrowserControl, at any
            // depth.
            BrowserControl browserControl = UIHelper.FindVisualChild<BrowserControl>(hostableControl);
            return browserControl != null;
        }
    }
}
