// Stand-in for the maker's economic-analysis service (interactive-charting-ea). It serves the
// frequency conversion of series ("resampleSettings"): each posted item {fql, conversion,
// distribution, naHandling, freq, seriesId} comes back as {fql, label, seriesId}, its formula asking
// the formula server for the new frequency (the third argument of every NAME(start, end, frequency)
// call is set, or added). The formula stand-in takes the last value of each period, so the
// conversion and distribution methods only name the series. A frequency the formula server does not
// know, and any other endpoint, is refused as the service refuses: a status other than 200, the text
// in the body and the ICS_ERROR header naming who should see it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class EconomicAnalysisService
    {
        public const string ServiceName = "interactive-charting-ea";

        private static readonly HashSet<string> Frequencies = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "D", "W", "M", "Q", "CQ", "FQ", "Y", "CY", "FY"
        };

        // NAME(start, end) or NAME(start, end, frequency); a call with no arguments is a latest value.
        private static readonly Regex Call = new Regex(@"(?<name>[A-Za-z_][A-Za-z0-9_]*)\((?<start>[^,()]*),(?<end>[^,()]*)(,(?<freq>[^,()]*))?\)");

        public static int Answer(string route, byte[] data, out string body, out string error)
        {
            error = null;
            if (route != "resampleSettings")
            {
                body = "The economic-analysis service has no endpoint " + route;
                error = "LOG";
                return 404;
            }

            var items = JArray.Parse(data == null ? "[]" : Encoding.UTF8.GetString(data));
            var answer = new JArray();
            foreach (var item in items)
            {
                var frequency = (string)item["freq"] ?? string.Empty;
                if (!Frequencies.Contains(frequency))
                {
                    body = "The frequency " + frequency + " cannot be applied to " + (string)item["seriesId"];
                    error = "LOG_AND_ERROR";
                    return 400;
                }
                var formula = (string)item["fql"] ?? string.Empty;
                var names = new List<string>();
                var converted = Call.Replace(formula, m =>
                {
                    names.Add(m.Groups["name"].Value);
                    return m.Groups["name"].Value + "(" + m.Groups["start"].Value + "," + m.Groups["end"].Value + "," + frequency + ")";
                });
                answer.Add(new JObject
                {
                    { "fql", converted },
                    { "label", string.Join(", ", names.Distinct()) + " (" + frequency.ToUpperInvariant() + ", " + (string)item["conversion"] + ")" },
                    { "seriesId", item["seriesId"] }
                });
            }
            body = answer.ToString(Newtonsoft.Json.Formatting.None);
            return 200;
        }
    }
}
