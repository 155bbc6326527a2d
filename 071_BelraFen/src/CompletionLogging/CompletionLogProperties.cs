/*
 * Builds the flat property set for one completion usage-log entry. CompletionLogProperties copies
 * the action id, component prog id, app name and process id from an OperationStartParams. It also
 * nests an AtlasSreOperationLogFields, which in turn nests an AtlasSreResolvedLogFields built from
 * the same action id and component. GetUsageLogProperties then turns all of this into a
 * string-to-string dictionary. Nested objects, booleans and numbers are written as JSON text
 * behind an "@JSON:" marker, and plain strings are written as they are.
 */
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using BelreVo.Utilities.Atlas.TerminationLogging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelraFen.CompletionLogging
{
    [Serializable]
    public class CompletionLogProperties
    {
        /// <summary>
        /// Used only for the nested SRE fields, so null members such as a null Duration or a null
        /// Service are dropped from that JSON instead of being written as null.
        /// </summary>
        private static readonly JsonSerializerSettings OmitNullValues = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore
        };

        [JsonProperty("atlasSre")]
        public AtlasSreOperationLogFields SubFields;
        [JsonProperty("COIComponent")]
        public string CoiComponent;
        [JsonProperty("ActionID")]
        public string ActionId;
        [JsonProperty("includeInSre")]
        public bool ShouldIncludeInSre;
        [JsonProperty("APP")]
        public string OfficeAppName;
        [JsonProperty("appPid")]
        public int AppPid;

        /// <summary>
        /// shouldLogToSre defaults to true, and CompletionResultHandler passes false unless the
        /// action id mentions refresh. operationStartInfo, its Data and its AppInfo must all be
        /// non-null, because each is dereferenced here.
        /// </summary>
        public CompletionLogProperties(bool wasOperationSuccessful, OperationStartParams operationStartInfo, bool shouldLogToSre = true)
        {
            SubFields = new AtlasSreOperationLogFields(wasOperationSuccessful, operationStartInfo.Data);
            ActionId = operationStartInfo.Data.ActionId;
            ShouldIncludeInSre = shouldLogToSre;
            CoiComponent = operationStartInfo.Data.CoiComponentProgId;
            OfficeAppName = GetAppNameForProcess(operationStartInfo.AppInfo.ProcessNameWithoutExtension);
            AppPid = operationStartInfo.AppInfo.WindowsProcessId;
        }

        public Dictionary<string, string> GetUsageLogProperties()
        {
            // Keys match the JsonProperty names on the fields, plus a fixed "__clp_index" of
            // "atlas_completion". For a successful operation with pid 4120, the entries include
            // includeInSre "@JSON:true" and appPid "@JSON:4120".
            return new Dictionary<string, string> {
                { "__clp_index", "atlas_completion" },
                { "atlasSre", "@JSON:" + JsonConvert.SerializeObject(SubFields, OmitNullValues) },
                { "COIComponent", CoiComponent },
                { "ActionID", ActionId },
                { "includeInSre", "@JSON:" + JsonConvert.SerializeObject(ShouldIncludeInSre) },
                { "APP", OfficeAppName },
                { "appPid", "@JSON:" + AppPid.ToString() },
                };
        }

        private string GetAppNameForProcess(string processNameWithoutExtension)
        {
            // Normalises the name before the lookup, so a process name "foo" is passed on as
            // "FOO.EXE".
            return TerminationLoggerUtilities.StandardAppNameFromProcess((processNameWithoutExtension + ".exe").ToUpper());
        }
    }

    [Serializable]
    public class AtlasSreOperationLogFields
    {
        [JsonProperty("resultBool")]
        public readonly bool ResultBool;
        [JsonProperty("mappingVersion")]
        public int MappingVersion;
        [JsonProperty("resolved")]
        public AtlasSreResolvedLogFields ResolvedFields;
        [JsonProperty("duration")]
        public int? Duration;
        [JsonProperty("startTime")]
        public string StartTime;
        [JsonProperty("operationId")]
        public string OperationId;

        [JsonProperty("result")]
        public string Result
        {
            get
            {
                // Result and ResultNum are read-only views of ResultBool, giving "success" and 1
                // or "fail" and 0 in the serialized output.
                if (!ResultBool)
                {
                    return "fail";
                }
                return "success";
            }
        }
        [JsonProperty("resultNum")]
        public float ResultNum
        {
            get
            {
                if (!ResultBool)
                {
                    return 0;
                }
                return 1;
            }
        }
        [JsonProperty("fieldsVersion")]
        public int FieldsVersion = 1;
        [JsonProperty("event")]
        public string SreEventName = "atlasSreOperation";

        /// <summary>
        /// MappingVersion is not set here and stays at 0. StartTime uses the round-trip "o" format,
        /// so the offset and fractional seconds are kept. Duration is copied as is and is omitted
        /// from the JSON when null.
        /// </summary>
        public AtlasSreOperationLogFields(bool wasOperationSuccessful, OperationData data)
        {
            ResultBool = wasOperationSuccessful;
            Duration = data.DurationInMs;
            ResolvedFields = new AtlasSreResolvedLogFields(data.ActionId, data.CoiComponentProgId);
            StartTime = data.StartTime.ToString("o");
            OperationId = data.OperationId;
        }
    }

    [Serializable]
    public class AtlasSreResolvedLogFields
    {
        [JsonProperty("category")]
        public string Category = "AdHoc";
        [JsonProperty("service")]
        public string Service = "unknown";
        [JsonProperty("method")]
        public string Method = "unknown";

        /// <summary>
        /// Service and Method take the passed values even when those are null, replacing their
        /// "unknown" defaults, while Category keeps "AdHoc".
        /// </summary>
        public AtlasSreResolvedLogFields(string actionId, string coiComponent)
        {
            Service = coiComponent;
            Method = actionId;
        }
    }
}
