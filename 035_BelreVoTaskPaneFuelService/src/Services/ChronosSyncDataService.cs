/*
 * Fetches ChronosSyncData for a URL through the get_chronos_sync_data service call, passing 1 to
 * the ServiceArgsBase constructor.
 */
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using Newtonsoft.Json;
using System;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class ChronosSyncDataArgs : ServiceArgsBase
    {
        public string Url { get; private set; }

        public ChronosSyncDataArgs(string url) : base(1)
        {
            Url = url;
        }
    }

    static class ChronosSyncDataService
    {
        internal static ChronosSyncData GetChronosSyncData(ChronosSyncDataArgs args)
        {
            var result = new ChronosSyncData();

            try
            {
                // The default-constructed ChronosSyncData is returned only when the request or
                // deserialization throws. Otherwise the deserialized value is returned as is,
                // which may be null.
                result = JsonConvert.DeserializeObject<ChronosSyncData>(ServiceManager.ServiceRequest("get_chronos_sync_data", args));
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
            return result;
        }
    }
}
