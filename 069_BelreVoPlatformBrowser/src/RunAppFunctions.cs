/*
 * Exposes two promise-based JavaScript calls to native code and records which ones were used.
 * cacheRequest maps one of two fixed setting keys to a REST data-service call, deserializes the
 * JSON reply and returns a single string. run parses its arguments into a RunAppArguments and
 * launches an application through RunAppHandler. Both paths add a name to a per-instance set, and
 * LogUsage later reports the two sets along with the URL and app name it is given.
 */
using BelreVo.Interop.DataService;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Browser
{
    public class RunAppFunctions : FunctionNotary
    {
        /// <summary>
        /// Holds the setting keys passed to cacheRequest. A key is added before it is checked, so
        /// unhandled or failing requests are counted too, and the set keeps each key only once.
        /// </summary>
        private readonly HashSet<string> cacheUsage = new HashSet<string>();
        /// <summary>
        /// Holds the names of apps whose launch returned normally.
        /// </summary>
        private readonly HashSet<string> runAppUsage = new HashSet<string>();

        public class DataServiceException : Exception
        {
            public DataServiceException(string message) : base(message)
            {
            }
        }

        //This class is used to map json properties to member names in the .NET class (for JsonConvert.Deserialization).
        //The property name from json is UI_LANGUAGE.
        private class SystemWidePreferenceResponse
        {
            [JsonProperty("UI_LANGUAGE")]
            public string uiLanguage;
        }

        //this class is used to map json properties to member names in the .NET class (for JsonConvert.Deserialization)
        private class DatabaseOrderResponse
        {
            public Result result;
            public class Result
            {
                [JsonProperty("db_order")]
                public JObject databaseOrder;
            }
        }

        public void RegisterFunctionsWithRegistry(FunctionRegistry registry)
        {

        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            // cacheRequest has no argument parser, so JsCacheRequest reads the raw JavaScript
            // arguments.
            registry.RegisterAsyncFunction(
                Request, 
                JSNamespace.PromiseRunApp, 
                new JSAPIFunction(JsCacheRequest));
            // The parser runs before JsRun, so JsRun receives the one-element array built by
            // JsRunParseArguments.
            registry.RegisterAsyncFunction(
                Run, 
                JSNamespace.PromiseRunApp, 
                new JSAPIFunction(JsRun), 
                new ArgumentParserFunction(JsRunParseArguments));
        }

        public void LogUsage(string name, string url)
        {
            //log usage data to Atlas
            //we only care about cacheRequests or runApps that are run
            if (cacheUsage.Count == 0 && runAppUsage.Count == 0)
            {
                return;
            }

            // Each set is joined with commas, and an empty set becomes "". The sets are not
            // cleared afterwards, so later calls report all usage so far.
            Dictionary<string, string> logMap = new Dictionary<string, string>
            {
                { "CacheUsage", string.Join(",", cacheUsage.ToArray()) },
                { "RunAppUsage", string.Join(",", runAppUsage.ToArray()) },
                { "URL", url },
                { "AppName", name }
            };

            Log.Usage("JavaScriptRunApp", logMap);
        }

        private string CallService(string serviceName, string path)
        {
            // read REST: retry up to three times with this request in case of error, timeout etc
            ExecutorClass e = new ExecutorClass();
            IRequest request = e.CreateRequest(serviceName, path);
            // The request is built once and resent on every attempt.
            for (int i = 0; i < 3; i++)
            {
                IResponse response = e.Execute(request);
                if (response.RequestSucceeded())
                    return response.DataAsString;
            }

            // else return null
            return null;
        }

        private T DataServiceResult<T>(string serviceName, string path) 
        {
            // calls REST for the datakey requested
            string result = CallService(serviceName, path);

            // An empty body fails the same way as the null returned after the retries run out, so
            // an empty string is never deserialized.
            if (string.IsNullOrEmpty(result))
            {
                throw new DataServiceException("Request to " + serviceName + " failed.");
            }

            // we have the answer, so deserialize into our expected objects
            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(result);
        }


        /// <summary>
        /// Fetches settings from the datastore.
        /// </summary>
        /// <param name="arguments"></param>
        /// <param name="result"></param>
        private void JsCacheRequest(Array arguments, ref object result)
        {
            // The first argument must be a string or null. Any other type makes the cast throw
            // InvalidCastException, and an empty array makes GetValue throw
            // IndexOutOfRangeException.
            string request = (string)arguments.GetValue(0);
            
            cacheUsage.Add(request);

            // DB Order
            if (request == "VMS_SETTINGS/DB_ORDER")
            {
                DatabaseOrderResponse dbOrderResponse = this.DataServiceResult<DatabaseOrderResponse>(
                    "HtmlReportData",
                    "?service_id=fetch_db_order"
                );

                // The db_order object under result is turned back into compact JSON text, so
                // JavaScript receives a string. A reply without result or db_order yields null and
                // reaches the throw below.
                result = dbOrderResponse?.result?.databaseOrder?.ToString(Formatting.None);
                if (result == null)
                {
                    throw new Exception("A problem occurred while requesting " + request);
                }
            }
            // UI_LANGUAGE. 
            else if (request == "VMS_SETTINGS/SWP:GUI_GLOBAL_PREFERENCES_V1_01:UI_LANGUAGE")
            {
                SystemWidePreferenceResponse swpResponse = this.DataServiceResult<SystemWidePreferenceResponse>(
                    "UserSettings", 
                    "settings?section=GUI_GLOBAL_PREFERENCES_V1_01"
                );

                // The JSON literal null deserializes to a null object, which the null-conditional
                // operator handles; a reply without UI_LANGUAGE also leaves the field null and is
                // reported as an error.
                result = swpResponse?.uiLanguage;
                if (result == null)
                {
                    throw new Exception("A problem occurred while requesting " + request);
                }
            }
            // Unhandled request - throw
            else
            {
                throw new ArgumentException("Unhandled request " + request);
            }
        }

        private void JsRun(Array argument, ref object result)
        {
            // Index 0 holds the RunAppArguments made by JsRunParseArguments, not raw JavaScript
            // input.
            RunAppArguments raa = (RunAppArguments)argument.GetValue(0);
            result = RunAppHandler.RunApp(raa);
            // This runs only after RunApp returns, so a launch that throws leaves no usage entry.
            runAppUsage.Add(raa.AppName);
        }

        private Array JsRunParseArguments(Array arguments)
        {
            // All raw arguments go to the RunAppArguments constructor, which does the parsing.
            RunAppArguments runAppArguments = new RunAppArguments(arguments);

            return new[] { runAppArguments };
        }

        /// <summary>
        /// These are the names JavaScript uses for the two functions registered above.
        /// </summary>
        private static readonly string Request = "cacheRequest";
        private static readonly string Run = "run";
    }
}
