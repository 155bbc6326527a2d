/*
 * Exposes settings stored under the CYDADEX registry key as static members, read again on every
 * access, with a default where the helper accepts one. Timeout values are read from CYDADEX\LRR,
 * where a per-service subkey overrides the shared value.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public static class Settings
    {
        public static string DebugDumpPath => RegistryHelper.GetRegistryStringSetting("CYDADEX", "CydaDexDebugDir");

        public static string DebugExceptions => RegistryHelper.GetRegistryStringSetting("CYDADEX", "CydaDexExceptions");

        public static bool ShouldUsePocEndpoint => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "CydaDexUsePOCEndpoint", false);

        /// <summary>
        /// Defaults to 5 when the registry value is absent.
        /// </summary>
        public static int PumpingSleepMs => RegistryHelper.GetRegistryIntSetting("CYDADEX", "PumpingSleepMs", 5);

        public static bool EnableThreadDebugging => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "EnableThreadDebugging", false);

        public static bool DisableLightStep => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "DisableLightStep", false);

        public static bool EnableGarbageCollection => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "EnableGarbageCollection", false);

        public static string StachFormatRegex => RegistryHelper.GetRegistryStringSetting("CYDADEX", "StachFormatRegex");

        public static bool DisableFdsReportTextPrefix => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "DisableFdsReportTextPrefix", false);

        public static bool FdsReportPrefixNonNumericStrings => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "FdsReportPrefixNonNumericStrings", false);

        /// <summary>
        /// Defaults to RenderUsingCopyToRange when no registry value is set.
        /// </summary>
        public static ExcelFileOutputter.RenderImplChoice ExcelToActiveRenderingImpl => RegistryHelper.GetRegistryEnumSetting("CYDADEX", "ExcelToActiveRenderingImpl", ExcelFileOutputter.RenderImplChoice.RenderUsingCopyToRange);

        public static bool DisableExcelEventsOnWbCloseForFdsReport => RegistryHelper.GetRegistryBoolSetting("CYDADEX", "DisableExcelEventsOnWbCloseForFdsReport", false);

        /// <summary>
        /// Both this and LongRunningDeadline read from CYDADEX\LRR, and a per-service subkey
        /// overrides the shared value.
        /// </summary>
        public static uint Timeout(string serviceName)
        {
            return ReadLRRValue(serviceName, "Timeout", 120000);
        }

        public static uint LongRunningDeadline(string serviceName)
        {
            // Defaults to 50000 when neither the shared key nor the service subkey sets
            // LRRDeadline.
            return ReadLRRValue(serviceName, "LRRDeadline", 50000);
        }

        private static uint ReadLRRValue(string serviceName, string regValue, uint defaultValue)
        {
            string LRR_KEY = "CYDADEX\\LRR";
            // The shared value, falling back to the hard-coded default, becomes the default for
            // the per-service read. Example: shared Timeout 90000 with no service value gives
            // 90000.
            int genericBackStop = RegistryHelper.GetRegistryIntSetting(LRR_KEY, regValue, (int)defaultValue);
            int serviceSetting = RegistryHelper.GetRegistryIntSetting(LRR_KEY + "\\" + serviceName, regValue, genericBackStop);
            // A negative stored value falls back to the hard-coded default rather than the shared
            // one, and is checked before the cast so it is never turned into an unsigned number.
            return serviceSetting >= 0 ? (uint)serviceSetting : defaultValue;
        }
    }
}
