using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.UsageLogUtilities
{
    /// <summary>
    /// Allows different UsageLogUtilities classes to format data the same way
    /// </summary>
    public static class Formatter
    {
        /// <summary>
        /// Formats an object to be a key-value pair in a dictionary for CSA logging. Uses Newtonsoft.Json to generate a formatted string to be assigned to the "leo" key, appended to the "@JSON:" string.
        /// </summary>
        /// <param name="usageObj"> Object containing the data that must be resolved from a raw form.</param>
        /// <returns>Dictionary to be inputted into usageInfoParams with key "leo" and value matching a formatted json string with the object data. </returns>
        public static Dictionary<string, string> GenerateParameters(object usageObj)
        {
            // The object is serialized with default JsonConvert settings, so nulls and property
            // names appear as Newtonsoft emits them. A null usageObj yields "@JSON:null". The
            // "@JSON:" prefix marks the value as JSON for the usage log.
            return new Dictionary<string, string>
            {
                //Serialize data into a Json string and merge with CSA formatting.
                {"leo", "@JSON:" + JsonConvert.SerializeObject(usageObj)}
            };
        }
    }
}
