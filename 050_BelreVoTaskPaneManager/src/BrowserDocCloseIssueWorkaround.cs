using System.Windows.Controls;
using BelreVo.Platform.Browser;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// The workaround class for the issue associated with closing the browser controls.
    /// This issue is especially apparent on Outlook
    /// </summary>
    public class BrowserDocCloseIssueWorkaround
    {
        /// <summary>
        /// Maintain reference to the browser control while it is removed from its parent
        /// </summary>
        private BrowserControl _detachedBrowserControl;

        /// <summary>
        /// Maintain reference to the browser control's original parent while it is removed
        /// </summary>
        private Panel _parentPanel;

        /// <summary>
        /// Gets the PaneManager object and checks whether the fix needs to be applied by detatching the browser control from its parent panel
        /// </summary>
        /// <param name="paneManager">Associated panemanager associated with current browser control</param>
        public BrowserDocCloseIssueWorkaround(PaneManager paneManager)
        {
            // The registry switch is checked first so a disabled workaround never detaches
            // anything and CompleteOperation becomes a no-op.
            bool shouldDisable = RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "DisableBrowserDocCloseIssueWorkaround", false);
            if (shouldDisable)
            {
                TPLogger.Debug("BrowserDocCloseIssueWorkaround is disabled in registry.");
                return;
            }

            BrowserControl browserControl = paneManager.GetBrowserControl();
            if (browserControl == null)
            {
                // if the sidebar is not currently visible and being floated, or
                // the selected pane does not have a browser control, we don't need to do this workaround,
                // and there is nothing to re-attach, and no issue with closing the excel window.
                TPLogger.Debug("Sidebar not visible or browser control not on selected pane; skipping BrowserDocCloseIssueWorkaround");
                return;
            }

            // Only a Panel parent can be restored through Children, so any other parent leaves
            // both fields unset and nothing is detached.
            _parentPanel = browserControl.Parent as Panel;
            if (_parentPanel == null)
            {
                TPLogger.Warn("Found a browser control unexpectedly not parented by a Panel");
                return;
            }

            TPLogger.Debug("Detaching the browser control from its parent DockPanel as the first step in our workaround");
            // The control is held in a field after removal so CompleteOperation can put it back
            // into the same panel.
            _parentPanel.Children.Remove(browserControl);
            _detachedBrowserControl = browserControl;
        }

        /// <summary>
        /// Re-attach the browser control to its parent when it is finished being reparented on Sidebar
        /// </summary>
        public void CompleteOperation()
        {
            // Either field null means the constructor skipped the detach, so there is nothing to
            // restore.
            if (_detachedBrowserControl == null || _parentPanel == null)
            {
                return;
            }

            // Adding a child that is already present would fail, so reattachment is skipped but
            // state is still cleared.
            if (_parentPanel.Children.Contains(_detachedBrowserControl))
            {
                TPLogger.Debug("Browser control is unexpectedly still attached to its parent; skipping reattachment");
                Reset();
                return;
            }

            TPLogger.Debug("Re-attaching the browser control to its parent to complete our workaround");
            _parentPanel.Children.Add(_detachedBrowserControl);
            // Clearing both fields makes a second CompleteOperation call do nothing.
            Reset();
        }

        private void Reset()
        {
            _detachedBrowserControl = null;
            _parentPanel = null;
        }
    }
}
