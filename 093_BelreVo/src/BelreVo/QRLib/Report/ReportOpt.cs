using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

// Cache options from Research Report or Control Ribbon.
// Get options from Research Report and painting ribbon.
// Encapsulate other tying to used as OptCache.

namespace BelreVo.QRLib.Report
{
    /// <summary>
    /// Only usefuelservice is written to JSON; keyword and activecell carry JsonIgnore and are
    /// filled from the option dictionary.
    /// </summary>
    class ReportOpt
    {
        public void Init(Dictionary<string, string> opt)
        {
            // Throws KeyNotFoundException when either key is missing from the dictionary.
            keyword = opt["keyword"];
            activecell = opt["activecell"];
        }

        [JsonIgnore]
        public string keyword { get; set; }

        public bool usefuelservice { get; set; } = false;

        [JsonIgnore]
        public string activecell { get; set; }
    }
}
