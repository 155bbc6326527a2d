/*
 * Fetches standard-panel information through the outlook_standard_panel_info service call, sending
 * an argument object that adds nothing to ServiceArgsBase.
 */
using System;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
    class OutlookStandardPanelInfoArgsBase : ServiceArgsBase
    {
    }

    static class OutlookStandardPanelInfoService
    {
        internal static OutlookStandardPanelInfo GetOutlookStandardPanelInfo()
        {
            var result = new OutlookStandardPanelInfo();

            try
            {
                var newResults = JsonConvert.DeserializeObject<OutlookStandardPanelInfo>(ServiceManager.ServiceRequest("outlook_standard_panel_info", new OutlookStandardPanelInfoArgsBase()));
                // A null reply or any logged exception leaves the empty OutlookStandardPanelInfo
                // in place, so this method never returns null.
                if (newResults != null)
                    result = newResults;
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }

            return result;
        }
    }
}
