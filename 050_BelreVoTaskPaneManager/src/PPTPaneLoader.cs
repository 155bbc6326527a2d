using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager
{
    public class PPTPaneLoader : PaneLoaderBase
    {
        public override List<HostableControl> PaneList()
        {
            // This flag is read on every call, but it only matters when the sell-side flag is off.
            bool isPitchlyActive = AtlasProductValidity.IsAtlasFeatureActive("PitchlySidebar");

            // Get the feature flag to deploy the simple sidebar whose ribbon would only include the OI Remote pane.
            bool isSellSideEligible = AtlasProductValidity.IsAtlasFeatureActive("OfficeRibbonSellSideExecutive");

            // Change the list to only include the OI Remote pane when this feature flag is active.
            List<PaneFactory.PaneType> paneTypes = new List<PaneFactory.PaneType>();
            // With the sell-side flag on, OIRemote is the only pane, regardless of the Pitchly and
            // debug settings.
            if (isSellSideEligible)
            {
                paneTypes.Add(PaneFactory.PaneType.OIRemote);
            }
            else
            {
                paneTypes.Add(PaneFactory.PaneType.PowerPointDetail);
                paneTypes.Add(PaneFactory.PaneType.PowerPointInsert);
                paneTypes.Add(PaneFactory.PaneType.PowerPointEdit);
                // Pitchly comes before OIRemote. Debug, when enabled for in-house users, is always
                // last.
                if (isPitchlyActive)
                {
                    paneTypes.Add(PaneFactory.PaneType.PowerPointPitchly);
                }
                paneTypes.Add(PaneFactory.PaneType.OIRemote);
                if (AtlasProductValidity.IsInhouseUser && ReadOnlySettings.EnableDebugTab)
                {
                    paneTypes.Add(PaneFactory.PaneType.Debug);
                }
            }
            
            return CreatePanesFromPaneTypes(paneTypes);
        }
    }
}
