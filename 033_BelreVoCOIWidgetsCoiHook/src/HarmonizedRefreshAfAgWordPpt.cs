/*
 * Runs the Word/PowerPoint refresh commands by submitting director actions while a progress meter
 * labelled with a resource message is shown. Each public method wraps its submissions in a
 * HarmonizedProgressMeter using block, so the meter is disposed even when a submission throws. Any
 * exception is logged rather than passed to the caller. The combined refresh submits the AF update
 * only when the ActiveFieldsWordPPT feature is active, then always submits the graph update.
 */
using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using System;

namespace BelreVo.COIWidgets.CoiHook
{
    internal class HarmonizedRefreshAfAgWordPpt
    {
        /// <summary>
        /// The director is created by ProgID when the object is built. Because CoiHandler builds
        /// this class in a field initializer, a failure to create "BelreVo.CoiDirector" surfaces
        /// when CoiHandler itself is constructed.
        /// </summary>
        private readonly ICoiDirectorInternal _coiDirector = (ICoiDirectorInternal) Microsoft.VisualBasic.Interaction.CreateObject("BelreVo.CoiDirector");

        public void HarmonizedRefreshAllAfAg()
        {
            try
            {
                using (new HarmonizedProgressMeter(_coiDirector, Resources.RefreshAfAgMsg))
                {
                    if (AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsWordPPT"))
                        CoreOfficeIntegration.SubmitAction(_coiDirector, "AF.APWUpdateAllAFs", true);

                    CoreOfficeIntegration.SubmitAction(_coiDirector, "Graph.UpdateAllAGs", true);
                }
            }
            catch (Exception e)
            {
                Log.Error("Harmonized refresh failed AF/AG", e);
            }
        }

        public void RefreshAllAg()
        {
            try
            {
                using (new HarmonizedProgressMeter(_coiDirector, Resources.RefreshAllAgMsg))
                {
                    CoreOfficeIntegration.SubmitAction(_coiDirector, "Graph.UpdateAllAGs", true);
                }
            }
            catch (Exception e)
            {
                Log.Error("Refresh All ActiveGraphs failed", e);
            }
        }

        public void RefreshAllAf()
        {
            try
            {
                using (new HarmonizedProgressMeter(_coiDirector, Resources.RefreshAllAfMsg))
                {
                    CoreOfficeIntegration.SubmitAction(_coiDirector, "AF.APWUpdateAllAFs", true);
                }
            }
            catch (Exception e)
            {
                Log.Error("Refresh All ActiveFields failed", e);
            }
        }

        public void RefreshSelectedAg()
        {
            try
            {
                using (new HarmonizedProgressMeter(_coiDirector, Resources.RefreshSelectedAgMsg))
                {
                    CoreOfficeIntegration.SubmitAction(_coiDirector, "Graph.APWUpdateAG", true);
                }
            }
            catch (Exception e)
            {
                Log.Error("Refresh Selected ActiveGraphs failed", e);
            }
        }

        public void RefreshSelectedAf()
        {
            try
            {
                using (new HarmonizedProgressMeter(_coiDirector, Resources.RefreshSelectedAfMsg))
                {
                    CoreOfficeIntegration.SubmitAction(_coiDirector, "AF.APWUpdateSelAFs", true);
                }
            }
            catch (Exception e)
            {
                Log.Error("Refresh Selected ActiveFields failed", e);
            }
        }
    }
}
