using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    public class WordPaneLoader : PaneLoaderBase
    {
        public override List<HostableControl> PaneList()
        {
            // Get the feature flag to deploy the simple sidebar whose ribbon would only include the OI Remote pane.
            bool isSellSideEligible = AtlasProductValidity.IsAtlasFeatureActive("OfficeRibbonSellSideExecutive");

            // Change the list to only include the OI Remote pane when this feature flag is active.
            List<PaneFactory.PaneType> paneTypes = new List<PaneFactory.PaneType>();
            // With this flag the other panes, including Debug, are never created.
            if (isSellSideEligible)
            {
                paneTypes.Add(PaneFactory.PaneType.OIRemote);
            }
            else
            {
                paneTypes.Add(PaneFactory.PaneType.WordDetail);
                paneTypes.Add(PaneFactory.PaneType.WordInsert);
                paneTypes.Add(PaneFactory.PaneType.WordEdit);
                // Debug needs both an in-house user and EnableDebugTab. Here it comes before
                // OIRemote, whereas the PowerPoint loader puts it last.
                if (AtlasProductValidity.IsInhouseUser && ReadOnlySettings.EnableDebugTab)
                {
                    paneTypes.Add(PaneFactory.PaneType.Debug);
                }
                paneTypes.Add(PaneFactory.PaneType.OIRemote);
            }
            
            return CreatePanesFromPaneTypes(paneTypes);
        }
    }
}
