/*
 * Requests chart metadata for a chart's XML and template through the get_chart_info service call
 * and returns it as a ChartInfo.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class ChartServiceArgs : ServiceArgsBase
    {
        public ChartServiceArgs(string chartXml, string chartTemplate)
        {
            ChartXml = chartXml;
            ChartTemplate = chartTemplate;
        }

        public string ChartXml { get; private set; }
        public string ChartTemplate { get; private set; }
    }

    static class ChartService
    {
        internal static ChartInfo GetChartInfo(ChartServiceArgs args)
        {
            var result = new ChartInfo();

            try
            {
                // Null is returned in four cases: an empty reply, a reply that deserializes to
                // null, a ChartInfo whose IsValid is false, or any exception (after logging it).
                // Callers must check for null.
                var jsonResponse = ServiceManager.ServiceRequest("get_chart_info", args);
                if (String.IsNullOrEmpty(jsonResponse))
                    return null;

                var chartInfo = JsonConvert.DeserializeObject<ChartInfo>(jsonResponse);
                if (chartInfo == null || !chartInfo.IsValid)
                    return null;
                result = chartInfo;

            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
                return null;
            }

            return result;
        }
    }
}
