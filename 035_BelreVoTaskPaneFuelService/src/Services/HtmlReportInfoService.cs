/*
 * Requests HTML report information for a set of keywords through get_html_info and reshapes the
 * loosely typed JSON reply into one dictionary per keyword. The reply is read as a
 * string-to-object dictionary, and an optional boolean Error entry is checked and removed. Only
 * requested keywords whose values are JSON containers are then copied.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json.Linq;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class HtmlReportInfoServiceArgs : ServiceArgsBase
    {
        public ISet<string> ReportKeywords { get; set; }
        public HtmlReportInfoServiceArgs(ISet<string> reportKeywords)
        {
            ReportKeywords = reportKeywords;
        }
    }

    class HtmlReportInfoService
    {
        internal static HtmlReportInfoResponse FetchHtmlReportInfo(HtmlReportInfoServiceArgs args)
        {
            HtmlReportInfoResponse response = new HtmlReportInfoResponse();
            try
            {
                var jsonResponse = ServiceManager.ServiceRequest("get_html_info", args);
                IDictionary<string, object> responseData = JsonConvert.DeserializeObject<Dictionary<string, object>>(jsonResponse);
                bool isError = false;
                if (responseData.ContainsKey("Error"))
                {
                    // The cast expects a JSON boolean. Any other Error value throws, which is
                    // caught below before ReportInfo is assigned.
                    isError = (bool)responseData["Error"];
                    responseData.Remove("Error");
                }
                if(!isError)
                {
                    response.ReportInfo = new Dictionary<string, Dictionary<string, object>>();
                    // Keywords absent from the reply get no entry, and reply keys that were not
                    // requested are ignored. Example: reply
                    // {"Error":false,"k1":{"a":1,"b":{"c":"x"}}} with keywords k1 and k2 gives
                    // ReportInfo k1 -> {a:1, b:{c:"x"}} and nothing for k2.
                    foreach(string keyword in args.ReportKeywords)
                    {
                        if(responseData.ContainsKey(keyword))
                        {
                            Dictionary<string, object> reportInfo = new Dictionary<string, object>();
                            // Plain strings or numbers are not containers, so they are skipped and
                            // add no entry. Object values further down are flattened one level
                            // into a string-to-object dictionary.
                            var jobj = responseData[keyword] as JContainer;
                            if(jobj != null) {
                                foreach(var item in jobj)
                                {
                                    if(item.Type == JTokenType.Property)
                                    {
                                        var jprop = item as JProperty;
                                        var jval = jprop.Value;
                                        if(jval.Type != JTokenType.Object)
                                        {
                                            reportInfo.Add(jprop.Name, jval.Value<object>());
                                        }
                                        else
                                        {
                                            reportInfo.Add(jprop.Name, jval.Children<JProperty>().ToDictionary(prop => prop.Name, prop => prop.Value.Value<object>()));
                                        }
                                    }
                                }
                                response.ReportInfo.Add(keyword, reportInfo);
                            }
                        }
                    }
                }
                
            }
            catch (Exception e)
            {
                // ReportInfo is filled keyword by keyword, so an exception part way through
                // returns the entries added before it.
                ServiceManager.LogException(e);
            }
            return response;
        }
    }
}
