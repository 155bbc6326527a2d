/*
 * Holds service settings deserialized from JSON, such as user, environment, limits, messages and
 * report states. In this code only ServiceRoutingInfo is read, by ServiceRouter.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceInfo 
    {
        public string Username { get; set; }
        public string SerialNumber { get; set; }
        public string Environment { get; set; }
        public Dictionary<string, Dictionary<string, object>> HtmlReportStates { get; set; }
        public int DetailChartCharacterLimit { get; set; }
        public int ErrorUpload { get; set; }
        public string DetailDeactivatedEqFdsMsg { get; set; }
        /// <summary>
        /// When null, ServiceRouter.Initialize leaves routing unset and every service uses the
        /// fallback.
        /// </summary>
        public ServiceRoutingInfo ServiceRoutingInfo { get; set; }
        public List<string> ServiceWarningMessages { get; set; }
        public bool ShouldUseHtmlFormulaDefinitions { get; set; }
        public string DatabaseOrderDialogUrl { get; set; }
    }
}
