using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.Containers;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Manager.Controls;
using static BelreVo.TaskPane.Lib.Globals;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Excel version of the pane manager.
    /// </summary>
    internal class ExcelPaneManager : PaneManager
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="suppressLoadOnInit">Flag to prevent loading the manager after reading the settings.json file.</param>
        internal ExcelPaneManager(bool suppressLoadOnInit)
            : base(suppressLoadOnInit, SidebarSettings.Language, shouldLoadHotKeys: true)
        {
        }

        /// <summary>
        /// Retrieves the pane loader module.
        /// </summary>
        /// <returns>An instance of the relevant pane loader.</returns>
        protected override PaneLoaderBase GetPaneLoader()
        {
            // Excel takes its culture from SidebarSettings.Language and, unlike Word and
            // PowerPoint, syncs right-to-left layout across managers.
            return new ExcelPaneLoader();
        }

        /// <summary>
        /// Retrieves the top-level container.
        /// </summary>
        /// <param name="panesControl">WPF container for the actual panes.</param>
        /// <returns>An instance of the relevant hosting container.</returns>
        protected override ContainerBase GetTopLevelContainer(PanesControl panesControl)
        {
            return new BelreVoOfficeContainer(panesControl);
        }

        /// <summary>
        /// Retrieves the pane container.
        /// </summary>
        /// <param name="loader">Instance of the pane loader.</param>
        /// <returns>An instance of the relevant pane container.</returns>
        protected override PanesControl GetPanesControl(PaneLoaderBase loader)
        {
            return new PanesControl(loader, AllPanesViewModel.HeaderMode.AlwaysShow);
        }

        /// <summary>
        /// Retrieves the settings window, as well as sets the default tab.
        /// </summary>
        /// <returns>The settings window.</returns>
        protected override ModalDialog GetSettingsWindow()
        {
            var window = new SidebarSettingsDialog();
            if (Container != null)
            {
                if (Container.IsPaneSelected(Constants.TabIdInsert) || Container.IsPaneSelected(Constants.TabIdEdit))
                {
                    window.insertTabControl.IsSelected = true;
                }
            }

            return window;
        }

        /// <summary>
        /// Retrieves additional methods that can be dynamically invoked with specific optional JS calls.
        /// </summary>
        /// <returns>List of available JS call method mappings.</returns>
        protected override List<ActionIDCaller> GetActionIDCallers()
        {
            // The name "Toggle Help Tab" is the key JS calls use to reach
            // ToggleTroubleshootingTab.
            return new List<ActionIDCaller>()
            {
                new ActionIDCaller("Toggle Help Tab", ToggleTroubleshootingTab, LoadFlag.Load, TimeFlag.DoNotTime)
            };
        }

        /// <summary>
        /// Returns the tab ID of the pane to be displayed by default.
        /// </summary>
        protected override string DefaultTabId => Constants.TabIdDetail;

        /// <summary>
        /// Activates and/or toggles the troubleshooting tab when the JS includes the <see cref="Constants.TabIdTroubleshooting"/> call.
        /// </summary>
        private void ToggleTroubleshootingTab()
        {
            if (Container == null)
            {
                return;
            }

            // The debug tab is toggled only along with an existing troubleshooting tab, so the two
            // stay in step each time.
            if (Container.PaneExists(Constants.TabIdTroubleshooting))
            {
                Container.TogglePaneVisibility(Constants.TabIdTroubleshooting);
                // Each tab is toggled on its own, so if their visibility already differs, a toggle
                // keeps them opposite.
                if (ReadOnlySettings.EnableDebugTab && Container.PaneExists(Constants.TabIdDebug))
                {
                    Container.TogglePaneVisibility(Constants.TabIdDebug);
                }
            }
        }
    }
}
