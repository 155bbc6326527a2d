/*
 * Supplies the Outlook sidebar with one main pane, built from its type by the base class helper
 * with no feature or settings checks.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager
{
    public class OutlookPaneLoader : PaneLoaderBase
    {
        public override List<HostableControl> PaneList()
        {
            List<PaneFactory.PaneType> paneTypes = new List<PaneFactory.PaneType>
            {
                PaneFactory.PaneType.OutlookMain
            };

            return CreatePanesFromPaneTypes(paneTypes);
        }
    }
}
