/*
 * Builds the ordered list of Excel sidebar panes: the detail, insert and edit panes always come
 * first, then cloud refresh, remote and help panes as feature checks and settings allow. The base
 * class helper turns the type list into controls, and the help panes then get their visibility
 * from sidebar settings.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    public class ExcelPaneLoader : PaneLoaderBase
    {
        public override List<HostableControl> PaneList()
        {
            // In-house users get the help panes even when the SidebarHelpTab feature is off; the
            // debug pane can only be added inside this gate.
            bool isHelpPaneActive = AtlasProductValidity.IsInhouseUser || AtlasProductValidity.IsAtlasFeatureActive("SidebarHelpTab");
            bool isCloudRefreshFeatureActive = AtlasProductValidity.IsAtlasFeatureActive("CloudRefresh");
            List<PaneFactory.PaneType> paneTypes = new List<PaneFactory.PaneType>
            {
                PaneFactory.PaneType.ExcelDetail,
                PaneFactory.PaneType.ExcelInsert,
                PaneFactory.PaneType.ExcelEdit
            };
            if (isCloudRefreshFeatureActive)
            {
                paneTypes.Add(PaneFactory.PaneType.CloudRefresh);
            }
            // The remote pane is always present and sits after cloud refresh when that pane is
            // added.
            paneTypes.Add(PaneFactory.PaneType.OIRemote);
            if (isHelpPaneActive)
            {
                paneTypes.Add(PaneFactory.PaneType.Troubleshooting);
                if (ReadOnlySettings.EnableDebugTab)
                {
                    paneTypes.Add(PaneFactory.PaneType.Debug);
                }
            }

            List<HostableControl> panes = CreatePanesFromPaneTypes(paneTypes);

            if (isHelpPaneActive)
            {
                // Panes are matched by ID, not type; troubleshooting follows the help tab setting
                // alone, while debug also needs EnableDebugTab.
                foreach (HostableControl pane in panes)
                {
                    if (pane.ID == Globals.Constants.TabIdTroubleshooting)
                    {
                        pane.PaneVisible = SidebarSettings.ShowHelpTab;
                    }
                    if (pane.ID == Globals.Constants.TabIdDebug)
                    {
                        pane.PaneVisible = ReadOnlySettings.EnableDebugTab && SidebarSettings.ShowHelpTab;
                    }
                }
            }

            return panes;
        }
    }
}
