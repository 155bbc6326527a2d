using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General.IcsService;
using BelreVo.Platform.DataServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


namespace BelreVo.Platform.Application.ICS.General.Utilities
{
    /// <summary>
    /// Totally agnostic of the Usage/Logging backend. Only responsible for logging application values.
    /// Apprenda Kibana/InfluxDB - The VAST Majority of Atlas Functions OP interact with AdrLogger (Which handles acknowledging logging is dependent upon Dynamic Configs associated w/ the user).
    /// Splunk - Certain Events we want supercharged monitoring           - Sent via AtlasLogger.Usage events and relayed in realtime w/o relaying to DynamicConfigs.
    /// </summary>
    public class LogUsageUtilities
    {
        public class LogConstants
        {
            public static readonly string Usage = "UsageLogging";
            public static readonly string KibanaNamespace = "PCICUsage";
            public static readonly string SeriesOps = "SeriesOps";
            public static readonly string PlotOps = "PlotOps";
            public static readonly string ChartOps = "ChartOps";
            public static readonly string UserClass = "UserClass";
        }

        // needed to let the "PCIC" pseudo namespace in Splunk recognize this event.
        // Important: This must be an oversight or bug on the backend, as Splunk should be able to infer this.
        private const string InteractiveChartingProductNamePefix = "InteractiveCharting.";
        /// <summary>
        /// Placed in front of every value LogAsJsonValue sends, ahead of the serialized JSON.
        /// </summary>
        private const string JsonEventPropertyValuePrefix = "@JSON:";

        private static readonly Lazy<BelreVoCredentials> _userInformation;

        #region User Class Caching Related Code
        /// <summary>
        /// Fields requested per user. ParseUserData reads each one back as the first array element
        /// under the "user-serial" key, e.g. "u1-42.USERCLASS[0]".
        /// </summary>
        private const string query = "USERCLASS,POSITION";
        static string _userClass;
        static string _position;
        private static string UserClass { get { return _userClass; } }
        private static string Position { get { return _position; } }

        /// <summary>
        /// Gets the User's username and serial from the UserService
        /// </summary>
        private static BelreVoCredentials GetCredentials()
        {
            try
            {
                return new BelreVoUserCredentialsService().GetEffectiveCredentials();
            }
            catch (Exception exc)
            {
                LogUsageUtilities.LogLoggingException(LogUsageUtilities.LogConstants.Usage, exc, LogUsageUtilities.LogConstants.UserClass);
                return null;
            }
        }

        private static string GetUserInformation()
        {
            BelreVoCredentials credentials = _userInformation.Value;
            if (credentials == null)
            {
                return null;
            }

            string user = credentials.UserName;
            string serial = credentials.Serial;

            // Both parts are required. Otherwise no URL is built and user class stays unknown.
            return (user != null && serial != null) ? user + "-" + serial : null;
        }

        /// <summary>
        /// Get's PADD UserClass/Position from the UserMetaData Web Service.
        /// </summary>
        private static void ParseUserData()
        {
            // Called only from the static constructor, so user class and position are fetched once
            // and never refreshed. A null response leaves both null.
            var url = CreateUrl();
            if (url == null)
            {
                _userClass = _position = null;
                return;
            }

            string json = BelreVo.Platform.Application.ICS.General.IcsService.ClientMetadataProtocol.ParseMetadata(url);
            if (json != null)
            {
                var o = JObject.Parse(json);
                // With errorWhenNoMatch false, a missing token gives null rather than an
                // exception.
                _userClass = o.SelectToken(GetUserInformation() + ".USERCLASS[0]", false)?.ToString();
                _position = o.SelectToken(GetUserInformation() + ".POSITION[0]", false)?.ToString();
            }
        }

        /// <summary>
        /// Builds the user meta data web service query for the current user.
        /// If the URL has unrecognizable changes in the future this will need to be maintained.
        /// </summary>
        private static string CreateUrl()
        {
            string url = null;
            string userInfo = GetUserInformation();

            if (userInfo != null)
            {
                url = "http://useradmin.example/useradmin?users=" + userInfo + "&fields="+query;
            }

            return url;
        }

        #endregion

        #region Logging Utility Methods

        static LogUsageUtilities()
        {
            // Must be created before ParseUserData runs, because that call reads the credentials
            // through it. If GetCredentials fails, its logging runs while UserClass and Position
            // are still null, so the payload goes out without them.
            _userInformation = new Lazy<BelreVoCredentials>(() => GetCredentials()); //Lazy to prevent additional bugs on when the PADDInfoProvider starts up and when we log first time
            _userClass = _position = null;
            ParseUserData();
        }

        /// <summary>
        /// This is a bit tricky as the Kibana namespaces correlate with a specific application/dll.
        /// To find PCICUsage you can: Search for PCICUsage in the InteractiveCharting repo and trace from there. 
        /// </summary>
        /// <param name="eventName"> The human readbale event name </param>
        /// <param name="value">The instant value to be logged</param>
        public static void LogAsRawValue(string eventName, string value)
        {
            Contract.Requires(eventName != null);
            Contract.Requires(value != null);

            // "Zoom" becomes "InteractiveCharting.Zoom". The single key is "Value".
            string logType = InteractiveChartingProductNamePefix + eventName;

            Dictionary<string, string> kv = new Dictionary<string, string>()
            {
                { "Value", value }
            };

            AtlasLogger.Usage(logType, kv);
        }

        /// <summary>
        /// Takes Apart the property piecewise taking advantage of the paired down NewtSoft.Json parser to gurantee
        /// Kibana compliant log values in exactly the way we want.
        ///
        /// NEVER PASS COMPLEX NESTED CLASSES HERE - This could cause disasterous consequences on the backend due to network and datastore overhead.
        /// </summary>
        /// <typeparam name="T">Really any complex C# class</typeparam>
        /// <param name="eventName">The human readbale event name</param>
        /// <param name="propertyName">The human readbale property name</param>
        /// <param name="propertyValue">The Dotnet Class or primitive - preferably you should not do complex classes - its usage critical</param>
        public static void LogAsJsonValue<T>(string eventName, string propertyName, T propertyValue)
        {
            Contract.Requires(eventName != null);
            Contract.Requires(propertyName != null);
            Contract.Requires(propertyValue != null);

            // Only JsonSerializationException is handled here; other exceptions reach the caller.
            // A value that does not serialize to a JSON object, such as a primitive or array,
            // is sent without user class or position.
            try
            {
                string logType = InteractiveChartingProductNamePefix + eventName;

                string jsonValue = JsonConvert.SerializeObject(propertyValue, Formatting.None);
                // Added before the prefix, because AddUserClassField parses the string as JSON. A
                // {A=1} value with both known becomes
                // "@JSON:{"A":1,"UserClass":"X","Position":"Y"}".
                jsonValue = AddUserClassField(jsonValue);
                string formattedJsonValue = string.Format("{0}{1}", JsonEventPropertyValuePrefix, jsonValue);

                Dictionary<string, string> kv = new Dictionary<string, string>()
                {
                    { propertyName, formattedJsonValue }
                };

                AtlasLogger.Usage(logType, kv);
            }
            catch (JsonSerializationException e)
            {
                AtlasLogger.Error("Logging Serialization Exception. Type is possibly not serializable.", e);
            }
        }

        public static void LogLoggingException(string eventName, Exception ex, string propertyName = "")
        {
            // The error line below is written even when the usage event fails.
            try
            {
                LogUsageUtilities.LogAsJsonValue(eventName, "LoggingException", new { Message = ex.Message, StackTrace = ex.StackTrace, Source = ex.Source, Data = ex.Data });
            }
            catch (Exception e)
            {
                AtlasLogger.Error("Failed to log logging error to CLP", e);
            }
            AtlasLogger.Error("Caught Exception when trying to log for event: " + eventName + ", property: " + propertyName + "\nException: " + ex.Message + "\nStackTrace: " + ex.StackTrace);
        }

        public static void TryLogAsJsonValue<T>(string eventName, string propertyName, Func<T> propertyValueGetter)
        {
            try
            {
                // The getter runs inside the try, so its exceptions are logged rather than thrown.
                // A null value logs nothing.
                var propertyValue = propertyValueGetter();

                if (propertyValue == null)
                {
                    return;
                }

                LogUsageUtilities.LogAsJsonValue(eventName, propertyName, propertyValue);
            }
            catch (Exception exc)
            {
                LogUsageUtilities.LogLoggingException(eventName, exc, propertyName);
            }
        }

        public static void TryLogAsJsonValue<T>(string eventGroup, Func<T> eventValue)
        {
            Dictionary<string, T> eventBlob = new Dictionary<string, T>();
            try
            {
                // The blob itself is never null, so a null value is still sent, e.g.
                // {"ChartOps":null}, under event "UsageLogging" and property "PCICUsage".
                eventBlob[eventGroup] = eventValue();
                LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.Usage, LogUsageUtilities.LogConstants.KibanaNamespace, () => eventBlob);
            }
            catch (Exception exc)
            {
                LogUsageUtilities.LogLoggingException(LogUsageUtilities.LogConstants.Usage, exc, LogUsageUtilities.LogConstants.KibanaNamespace);
            }
        }

        private static string AddUserClassField(string valueAsJsonString)
        {
            if (UserClass == null && Position == null)
            {
                return valueAsJsonString;
            }

            var jsonObject = JToken.Parse(valueAsJsonString) as JObject;
            if (jsonObject == null)
            {
                return valueAsJsonString;
            }
            // JObject.Add throws if the payload already has a UserClass or Position property.
            jsonObject.Add("UserClass", UserClass);
            jsonObject.Add("Position", Position);

            return JsonConvert.SerializeObject(jsonObject, Formatting.None);
        }
        #endregion

    }

}
