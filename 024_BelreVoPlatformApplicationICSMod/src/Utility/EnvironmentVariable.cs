using BelreVo.Platform.Application.ICS.Batching;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Utility
{
    /// <summary>
    /// Reads a user-level environment variable only once, on first access, and falls back to a
    /// default if the variable is not set.
    /// </summary>
    public class EnvironmentValue<T>
    {
        private readonly string _environmentVariableName;
        private readonly Func<T> _valueFactory;
        private readonly Lazy<T> _value;

        public EnvironmentValue(string environmentVariableName, T defaultValue)
        {
            Contract.Requires(environmentVariableName != null, "null != environmentVariableName");
            _environmentVariableName = environmentVariableName;

            // Deferred through Lazy, so a change to the variable after the first read is not seen
            // until the process restarts.
            _valueFactory = () => GenerateValue(defaultValue);
            _value = new Lazy<T>(_valueFactory);

        }

        private T GenerateValue(T defaultValue)
        {
            T value = Utilities.NaConvert.Convert<T>(defaultValue);
            // Only the User target is read; process-level and machine-level variables are ignored.
            var envValue = Environment.GetEnvironmentVariable(_environmentVariableName, EnvironmentVariableTarget.User);
            if (envValue != null)
                value = Utilities.NaConvert.Convert<T>(envValue);
            return value;
        }

        public T Value { get { return _value.Value; } }
    }

    /// <summary>
    /// This class encapsulates common usages of environment variables throughout the ICS application
    /// 
    /// In general, classes that have concerns around external environment variables should route those through
    /// this class and refrain from calling them directly.
    /// </summary>
    public static class EnvironmentVariable
    {
        private static readonly EnvironmentValue<int> _batchExportPageResolutionOverride = new EnvironmentValue<int>("ICS_BATCH_EXPORT_PAGE_RESOLUTION_OVERRIDE", PageSetupInfo.DefaultPageResolution);
        /// <summary>
        /// The NA value cast to int serves as "no override" for the page size values.
        /// </summary>
        private static readonly EnvironmentValue<int> _batchExportPageSizeWidthOverride = new EnvironmentValue<int>("ICS_BATCH_EXPORT_PAGE_SIZE_WIDTH_OVERRIDE", (int)Utilities.NA.Val);
        private static readonly EnvironmentValue<int> _batchExportPageSizeHeightOverride = new EnvironmentValue<int>("ICS_BATCH_EXPORT_PAGE_SIZE_HEIGHT_OVERRIDE", (int)Utilities.NA.Val);
        /// <summary>
        /// A value in seconds; 900 is 15 minutes.
        /// </summary>
        private static readonly EnvironmentValue<int> _dataCacheMaxTime = new EnvironmentValue<int>("ICS_DATA_CACHE_MAX_TIME", 900);
        private static readonly General.EnvironmentFlag _disableDataCache = new General.EnvironmentFlag("ICS_DISABLE_DATA_CACHE");
        private static readonly EnvironmentValue<int> _batchExportShowXMLOption = new EnvironmentValue<int>("ICS_BATCH_EXPORT_SHOW_XML_OPTION", (int)Utilities.NA.Val);


        public static int BatchExportPageResolutionOverride
        {
            get { return _batchExportPageResolutionOverride.Value; }
        }

        public static int BatchExportPageSizeWidthOverride
        {
            get { return _batchExportPageSizeWidthOverride.Value; }
        }

        public static int BatchExportPageSizeHeightOverride
        {
            get { return _batchExportPageSizeHeightOverride.Value; }
        }

        /// <summary>
        ///  1. Gets the value of the environment variable defining the maximum time (in seconds) for historical data
        ///     caching from DataServices
        ///  2. Defaulted to 15 minutes
        /// </summary>
        public static int DataCacheMaxTime
        {
            get { return _dataCacheMaxTime.Value; }
        }

        /// <summary>
        /// 1. Gets the value of the environment variable defining whether historical data caching from DataServices is disabled
        /// 2. Defaulted to false as data caching is enabled by default and the environment variable has to be explicitly defined
        /// </summary>
        public static bool DisableDataCache
        {
            get { return _disableDataCache.Value; }
        }

        /// <summary>
        //  Gets the value of the environment variable defining whether to open XML automatically in a text editor while exporting 
        //  in Batch export .
        //  0-auto open XML
        //  1- do not open XML
        //  any other value and not defined - prompt 
        /// </summary>
        public static int BatchExportShowXMLOption
        {
            get { return _batchExportShowXMLOption.Value; }
        }


    }
}
