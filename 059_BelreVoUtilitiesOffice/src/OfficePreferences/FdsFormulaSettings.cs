using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.DataService;
using Newtonsoft.Json;
using System.Text;

namespace BelreVo.Utilities.Office.OfficePreferences
{
    /// <summary>
    /// Reads and writes formula preferences in one section of the preferences service, with a
    /// static cache of that section shared across the process.
    /// </summary>
    public static class FdsFormulaSettings
    {
        private const string SectionName = "ATLAS_USER_SETTINGS_V1_02_OFFICE";

        private const string CYDADEX_UseIsoCurrencyCode = "CYDADEX_UseIsoCurrencyCode";
        private const string CYDADEX_LabelsVisibility = "CYDADEX_LabelsVisibility";
        private const string CYDADEX_LabelOptions = "CYDADEX_LabelOptions";
        private const string CYDADEX_NaType = "CYDADEX_NaType";

        // A local cache of the user's settings section. It is populated the first time a setting is fetched
        // and kept up to date whenever a setting is persisted, to save network calls to the preferences service.
        private static Dictionary<string, object> _localSettingCache = null;

        static readonly Guid CLSID_Executor = typeof(ExecutorClass).GUID;

        private static void ExecuteSectionGet(string sectionName)
        {
            IExecutor executor = CoCreateInstanceInProc.Create<IExecutor>(CLSID_Executor);
            IRequest request = executor.CreateRequest("preferences", "settings");

            request.HttpMethod = HttpMethod_t.HTTP_GET;
            request.SetParameter(ParameterType_t.PARAMETER_TYPE_PATH, "section", sectionName);

            IResponse response = executor.Execute(request);

            if (!response.RequestSucceeded())
            {
                Log.Error(string.Format("[UserSettingsManagerBase.ExecutePropertyGet] Failed response: {0} {1} {2}",
                                        response.StatusCode,
                                        response.StatusText,
                                        response.DataAsString));

                throw new PreferencesException("An error occurred retrieving user preferences");
            }

            // The settings are retrieved from the preferences service as a dictionary that is serialized as a JSON 
            //  object string. Deserialize the JSON object string into a dictionary object that can be cached locally. 
            _localSettingCache = JsonConvert.DeserializeObject<Dictionary<string, object>>(response.DataAsString);
        }

        private static void ExecutePropertySet(string settingName, object value)
        {
            IExecutor executor = CoCreateInstanceInProc.Create<IExecutor>(CLSID_Executor);
            IRequest request = executor.CreateRequest("preferences", "settings");

            request.HttpMethod = HttpMethod_t.HTTP_PUT;
            request.SetParameter(ParameterType_t.PARAMETER_TYPE_PATH, "section", SectionName);

            // Convert the setting into a serialized object that the preferences service understands as
            //  a JSON object string.

            string serializedSettingsDictionaryStr;

            // Only strings are quoted. Other values go in through their ToString text, so longs
            // are written as bare JSON numbers, for example {"CYDADEX_NaType" : 2}.
            if (value.GetType() == typeof(string))
            {
                // Neither the name nor the value is escaped, so a quote inside the value would
                // produce invalid JSON.
                serializedSettingsDictionaryStr = string.Format("{{\"{0}\" : \"{1}\"}}", settingName, value);
            }
            else
            {
                // Don't put quotes around it
                serializedSettingsDictionaryStr = string.Format("{{\"{0}\" : {1}}}", settingName, value);
            }

            request.Data = Encoding.UTF8.GetBytes(serializedSettingsDictionaryStr);

            IResponse response = executor.Execute(request);

            if (!response.RequestSucceeded())
            {
                Log.Error(string.Format("[UserSettingsManagerBase.ExecutePropertySet] Failed response: {0} {1} {2}",
                                        response.StatusCode,
                                        response.StatusText,
                                        response.DataAsString));

                throw new PreferencesException("An error occurred persisting user preferences");
            }
        }

        private static void GetProperty(string settingName, out object value)
        {
            // The first read fetches the whole section once; later reads are served from the
            // cache.
            if (_localSettingCache == null)
            {
                // No local cache exists, this is our first attempt
                //  Cache the settings from the section
                ExecuteSectionGet(SectionName);
            }

            // A setting missing from the section comes back as null.
            _localSettingCache.TryGetValue(settingName, out value);
        }

        /// <summary>
        /// This method was created to reduce Preferences service as the user switches between different tool
        /// interfaces twice in a single formula (e.g. =Notations to FDSSearch to Label Options). The goal here is
        /// to reduce the number of invocations to the Get method from the service. In addition, since the
        /// ExecuteSectionGet is still called just to initialize setting cache, it should be faster to retrieve
        /// multiple properties at once instead of just one at a time.
        /// </summary>
        private static Dictionary<string, object> GetProperties(string[] settingNames)
        {
            var resultDict = new Dictionary<string, object>();

            if (_localSettingCache == null)
            {
                // No local cache exists, this is our first attempt
                // Cache the settings from the section
                ExecuteSectionGet(SectionName);
            }

            object value;

            foreach (string settingName in settingNames)
            {
                _localSettingCache.TryGetValue(settingName, out value);
                // Every requested name gets an entry, null when missing, so indexing the result
                // never throws. Add throws if the same name is passed twice.
                resultDict.Add(settingName, value);
            }

            return resultDict;
        }

        private static void SetProperty(string settingName, object value)
        {
            // Persist the value to the preferences service
            ExecutePropertySet(settingName, value);

            // Keep the local cache up to date
            if (_localSettingCache != null)
            {
                _localSettingCache[settingName] = value;
            }
        }

        public static string CurrencyCode
        {
            get
            {
                string defaultValue = "LOCAL";

                // Fetch the setting value from the preferences service
                object foundValue;
                GetProperty(CYDADEX_UseIsoCurrencyCode, out foundValue);

                // If the value is not of a valid type, return the default value
                string userSetting = foundValue as string;
                // Null, a non-string value or blank text all fall back to LOCAL.
                if (string.IsNullOrWhiteSpace(userSetting))
                {
                    return defaultValue;
                }

                return userSetting;
            }
            set
            {
                string settingValue = value;
                SetProperty(CYDADEX_UseIsoCurrencyCode, settingValue);
            }
        }

        public static LabelsTypeEnum ShowLabelOptions
        {
            get
            {
                var defaultValue = LabelsTypeEnum.All;

                // This method is the result of an optimization to reduce the number of network calls to the GET
                // method of the Preferenes service. Refer to comments on the GetProperties method for more
                // information.
                var settings = GetProperties(new[] { CYDADEX_LabelOptions, CYDADEX_LabelsVisibility });

                // Fetch the setting value from the preferences service
                object foundValue = settings[CYDADEX_LabelOptions];
                // The stored value is passed in, so no second lookup happens. A null value still
                // makes the helper look the setting up again.
                long? longSetting = GetSettingAsNullableLong(CYDADEX_LabelOptions, foundValue);

                if (longSetting != null)
                {
                    return (LabelsTypeEnum)longSetting;
                }

                // The new CYDADEX_LabelOptions setting is undefined, attempt to infer its value from CYDADEX_LabelsVisibility
                foundValue = settings[CYDADEX_LabelsVisibility];
                longSetting = GetSettingAsNullableLong(CYDADEX_LabelsVisibility, foundValue);

                if (longSetting != null)
                {
                    // Older boolean setting: 1 means All, and any other number means None.
                    return longSetting == 1 ? LabelsTypeEnum.All : LabelsTypeEnum.None;
                }

                // Neither value was able to be inferred, revert to the default
                return defaultValue;
            }
            set
            {
                // Stored as the enum's numeric value; the getter casts it back without checking
                // that it is defined.
                long settingValue = (long)value;
                SetProperty(CYDADEX_LabelOptions, settingValue);
            }
        }

        public static NaTypeEnum NaTypeText
        {
            get
            {
                var defaultValue = NaTypeEnum.PoundNA;

                // Fetch the setting value from the preferences service
                long? naTypeLong = GetSettingAsNullableLong(CYDADEX_NaType);

                if (naTypeLong != null)
                {
                    return (NaTypeEnum)naTypeLong;
                }

                return defaultValue;
            }
            set
            {
                long settingValue = (long)value;
                SetProperty(CYDADEX_NaType, settingValue);
            }
        }

        /// <summary>
        /// Never throws. Lookup or service failures are logged and reported as null, which makes
        /// the callers use their defaults.
        /// </summary>
        private static long? GetSettingAsNullableLong(string settingName, object value = null)
        {
            try
            {
                if (value == null)
                {
                    GetProperty(settingName, out value);
                }

                long? longSetting = TranslateValueToNullableLong(value);

                if (longSetting == null)
                {
                    OfficeLogger.Debug(
                        string.Format(
                            "Unable to translate \"{0}\" to user preference for {1} setting. No user preference for setting loaded.", value, settingName));
                }

                return longSetting;
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug("Problem encountered while loading user preference for " + settingName + " setting.", ex);
                return null;
            }
        }

        private static long? TranslateValueToNullableLong(object value)
        {
            try
            {
                if (value == null)
                {
                    return null;
                }
                else if (value is string)
                {
                    long longValue;
                    // Numeric strings such as "2" are accepted. Text that does not parse gives
                    // null instead of throwing.
                    if (!Int64.TryParse(value.ToString(), out longValue))
                        return null;
                    return longValue;
                }
                else
                    return (long?)value;
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug(
                    "Problem encountered while loading user preferences from " + SectionName + " section. Parsed value is " + value
                        .ToString(), ex);
                return null;
            }
        }

        private static long TranslateBoolToLong(bool boolValue)
        {
            return boolValue == true ? 1 : 0;
        }

        private static bool? TranslateLongToBool(long? longValue)
        {
            if (longValue == null)
                return null;
            return longValue == 1 ? true : false;
        }
    }
}
