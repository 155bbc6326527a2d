/*
 * Exposes four per-application switches for Excel, Outlook, PowerPoint and Word. Each reads its
 * own value name under the "OfficeIntegration" location through
 * RegistryHelper.GetRegistryBoolSetting and passes true as the default. The updater factories hand
 * these methods over as delegates, so the setting is read again every time an updater checks it.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.CompatibilityOptimizer
{
    public static class Settings
    {
        public const string OfficeIntegration = "OfficeIntegration";
        private const string AddExcelOptimizeForCompatibilityRegValue = "AddExcelOptimizeForCompatibility";
        private const string AddOutlookOptimizeForCompatibilityRegValue = "AddOutlookOptimizeForCompatibility";
        private const string AddPowerPointOptimizeForCompatibilityRegValue = "AddPowerPointOptimizeForCompatibility";
        private const string AddWordOptimizeForCompatibilityRegValue = "AddWordOptimizeForCompatibility";
        /// <summary>
        /// One default shared by all four switches, so an update goes ahead unless a stored value
        /// turns it off.
        /// </summary>
        private const bool DefaultAddOptimizeForCompatibility = true;

        public static bool ShouldAddExcelOptimizeForCompatibility()
            => RegistryHelper.GetRegistryBoolSetting(OfficeIntegration,
                AddExcelOptimizeForCompatibilityRegValue,
                DefaultAddOptimizeForCompatibility);

        public static bool ShouldAddOutlookOptimizeForCompatibility()
            => RegistryHelper.GetRegistryBoolSetting(OfficeIntegration,
                AddOutlookOptimizeForCompatibilityRegValue,
                DefaultAddOptimizeForCompatibility);

        public static bool ShouldAddPowerPointOptimizeForCompatibility()
            => RegistryHelper.GetRegistryBoolSetting(OfficeIntegration,
                AddPowerPointOptimizeForCompatibilityRegValue,
                DefaultAddOptimizeForCompatibility);

        public static bool ShouldAddWordOptimizeForCompatibility()
            => RegistryHelper.GetRegistryBoolSetting(OfficeIntegration,
                AddWordOptimizeForCompatibilityRegValue,
                DefaultAddOptimizeForCompatibility);
    }
}
