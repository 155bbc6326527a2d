/*
 * Fetches main-tab information through the outlook_main_tab_info service call, sending an argument
 * object that adds nothing to ServiceArgsBase.
 */
using System;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
    class OutlookMainTabInfoArgsBase : ServiceArgsBase
    {
    }

    static class OutlookMainTabInfoService
    {
        internal static OutlookMainTabInfo GetOutlookMainTabInfo()
        {
            var result = new OutlookMainTabInfo();

            try
            {
                var newResults = JsonConvert.DeserializeObject<OutlookMainTabInfo>(ServiceManager.ServiceRequest("outlook_main_tab_info", new OutlookMainTabInfoArgsBase()));
                // A null reply or any logged exception leaves the empty OutlookMainTabInfo in
                // place, so this method never returns null.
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
