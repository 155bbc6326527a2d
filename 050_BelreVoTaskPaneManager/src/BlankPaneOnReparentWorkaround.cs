using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Simulators can make the sidebar control visible and invisible during the excel API calls to re-parent the window,
    /// and simulators are getting detected as invisible and re-shown to display existing blank panes.
    /// Hide and Re-show the pane after the re-parent to avoid the issue,
    /// by recalling Pane Visible = False then Pane Visible = True.
    /// PaneBlankOnReparent feature flag should be disabled if this workaround interferes with proper sidebar behaviors.
    /// </summary>
    public class BlankPaneOnReparentWorkaround
    {
        /// <summary>
        /// Evaluated once per process when the class is first used, so a change to the setting or
        /// the application is not picked up until restart.
        /// </summary>
        private static bool ShouldFix = ShouldFixBlankPaneIssue();

        /// <summary>
        /// Any failure while probing the host turns the fix off rather than letting the static
        /// initializer throw.
        /// </summary>
        private static bool ShouldFixBlankPaneIssue()
        {
            try
            {
                return Globals.ExcelApplication != null
                       && ((Utilities.Office.Excel.ExcelApplication)Globals.ExcelApplication).HasSidebarBlankOnReparentBug
                       && !ReadOnlySettings.DisableBlankPaneFix;
            }
            catch (System.Exception ex)
            {
                Log.Error("Error checking if PaneBlankOnReparent fix should be applied", ex);
                return false;
            }
        }

        private bool SidebarIsVisibleAndFloating(PaneManager paneManager, ContainerBase container)
        {
            return paneManager != null && paneManager.Visible && container != null && container.Docked == false;
        }

        public void HideAndReShow(PaneManager paneManager, ContainerBase container)
        {
            try
            {
                // Only a visible, floating sidebar gets the hide and re-show; a docked or hidden
                // one is left untouched.
                if (ShouldFix && SidebarIsVisibleAndFloating(paneManager, container))
                {
                    // These next two lines will re-parent the control
                    paneManager.Visible = false;
                    // The false then true order matters: setting true alone on an already visible
                    // pane would not hide it first.
                    paneManager.Visible = true;
                }
            }
            catch (System.Exception ex)
            {
                Log.Error("Error finishing PaneBlankOnReparent fix", ex);
            }
        }
    }
}
