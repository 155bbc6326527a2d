/*
 * Request for SaveSettings that sends JsonSettings as the single JSON_SETTINGS argument, rebuilt
 * on every read.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class SaveSettingsRequest : IcsServiceRequest
	{
        private const string FunctionName = "SaveSettings";

        public string JsonSettings { get; set; }

        public override IDictionary<string, string> Arguments =>
            new Dictionary<string, string>
            {
                ["JSON_SETTINGS"] = JsonSettings,
            };

        public override string Function => FunctionName;
    }
}
