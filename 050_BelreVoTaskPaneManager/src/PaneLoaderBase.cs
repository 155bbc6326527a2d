/*
 * Base for loaders that supply the list of panes. Subclasses build that list from pane types with
 * CreatePanesFromPaneTypes, which uses PaneWrappersFromPaneTypes when PreLoadAllTabs is off and
 * PaneListFromPaneTypes when it is on.
 */
using System.Collections.Generic;
using PaneType = BelreVo.TaskPane.Manager.PaneFactory.PaneType;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager
{
    public abstract class PaneLoaderBase
    {
        public abstract List<HostableControl> PaneList();

        protected List<HostableControl> CreatePanesFromPaneTypes(List<PaneType> paneTypes)
        {
            if (!ReadOnlySettings.PreLoadAllTabs)
            {
                return PaneFactory.PaneWrappersFromPaneTypes(paneTypes);
            }

            return PaneFactory.PaneListFromPaneTypes(paneTypes);
        }
    }
}
