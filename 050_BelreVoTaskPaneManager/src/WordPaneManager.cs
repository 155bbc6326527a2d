using System.Collections.Generic;
using System.Globalization;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.Containers;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Manager.Controls;
using static BelreVo.TaskPane.Lib.Globals;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Word version of the pane manager.
    /// </summary>
    internal class WordPaneManager : PaneManager
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="suppressLoadOnInit">Flag to prevent loading the manager after reading the settings.json file.</param>
        internal WordPaneManager(bool suppressLoadOnInit)
            : base(suppressLoadOnInit, new CultureInfo("en-US"), shouldLoadHotKeys: false)
        {
            
        }

        /// <summary>
        /// Retrieves the pane loader module.
        /// </summary>
        /// <returns>An instance of the relevant pane loader.</returns>
        protected override PaneLoaderBase GetPaneLoader()
        {
            // Word differs from Excel in fixing the culture to en-US and not syncing right-to-left
            // layout across managers.
            return new WordPaneLoader();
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
            // Always opens on the insert tab, unlike PowerPoint and Excel, which choose it only
            // when an insert or edit pane is selected.
            return new WordPowerPointSidebarSettingsDialog()
            {
                insertTabControl =
                {
                    IsSelected = true,
                }
            };
        }

        /// <summary>
        /// Retrieves additional methods that can be dynamically invoked with specific optional JS calls.
        /// </summary>
        /// <returns>Null as no specific methods are available in Word.</returns>
        protected override List<ActionIDCaller> GetActionIDCallers()
        {
            // Null rather than an empty list, so the base class is expected to treat null as
            // having no action callers.
            return null;
        }

        /// <summary>
        /// Returns the tab ID of the pane to be displayed by default.
        /// </summary>
        protected override string DefaultTabId => Constants.TabIdDetail;
    }
}
