using System;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.Panes.CloudRefresh
{
    public static class BrowserFunctionArgumentsParser
    {
        /// <summary>
        /// Handles parsing of the arguments sent from the web app via CEF to the taskpane. These argumenst are json objects/strings/etc.,
        /// this will parse the arguments and convert them into the specified type.
        /// </summary>
        /// <typeparam name="T">The type to assign to the parsed arguments.</typeparam>
        /// <param name="arguments">The arguments parsed from a CEF function call.</param>
        /// <returns>An instance of the requested type from the CEF function call.</returns>
        public static T Parse<T>(Array arguments)
        {
            // Any parse failure is logged and turned into default(T), so callers must allow for
            // null on reference types.
            try
            {
                var output = default(T);
                // With no arguments the result is default(T); only the first argument is read and
                // must be a JSON string, a non-string becomes null before deserializing.
                if (arguments.Length > 0)
                {
                    output = JsonConvert.DeserializeObject<T>(arguments.GetValue(0) as string);
                }

                return output;
            }
            catch (Exception ex)
            {
                Log.Error("Unable to parse browser function argument", ex);
                return default;
            }
        }
    }
}
