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
    /// PowerPoint version of the pane manager.
    /// </summary>
    internal class PowerPointPaneManager : PaneManager
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="suppressLoadOnInit">Flag to prevent loading the manager after reading the settings.json file.</param>
        internal PowerPointPaneManager(bool suppressLoadOnInit)
            : base(suppressLoadOnInit, new CultureInfo("en-US"), shouldLoadHotKeys: false)
        {
            
        }

        /// <summary>
        /// Retrieves the pane loader module.
        /// </summary>
        /// <returns>An instance of the relevant pane loader.</returns>
        protected override PaneLoaderBase GetPaneLoader()
        {
            return new PPTPaneLoader();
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
            // The dialog opens on its default tab unless the checks below select the insert tab.
            var window = new WordPowerPointSidebarSettingsDialog();
            // Container can be null before the manager has loaded, in which case the dialog keeps
            // its default tab.
            if (Container != null)
            {
                // The edit pane also maps to the insert tab, since the dialog has no separate edit
                // tab selector here.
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
        /// <returns>Null as no specific methods are available in PPT.</returns>
        protected override List<ActionIDCaller> GetActionIDCallers()
        {
            return null;
        }

        /// <summary>
        /// Returns the tab ID of the pane to be displayed by default.
        /// </summary>
        protected override string DefaultTabId => Constants.TabIdDetail;
    }
}
