/*
 * Json.NET payload types for starting and ending an operation. The start carries operation data
 * plus identifying process information, and the end carries a flag to cancel the log.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    //----------------------------------
    // SERIALIZATION CLASSES: OPERATIONS
    //----------------------------------

    [JsonObject]
    public class OperationStartParams
    {
        public OperationData Data;
        public ProcessHelper.ProcessIdentification AppInfo;
    }

    [JsonObject]
    public class OperationEndParams
    {
        public bool CancelLog { get; set; }
    }
}
