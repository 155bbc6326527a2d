/*
 * Carries a selection type and selection details for JSON, and leaves out selectionInfo when it is
 * null.
 */
using Newtonsoft.Json;

namespace BelreVo.OiRemote.HostContext.Models
{
    public class ActiveSelection
    {
        [JsonProperty("selectionType")]
        public string SelectionType { get; set; }

        [JsonProperty("selectionInfo", NullValueHandling = NullValueHandling.Ignore)]
        public object Selection { get; set; }
    }
}
