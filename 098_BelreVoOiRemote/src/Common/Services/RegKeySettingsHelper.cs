/*
 * Reads a boolean registry setting by delegating to RegistryHelper, behind an interface so callers
 * such as FeatureDefinitionStore can take another implementation.
 */
using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OiRemote.Common.Services
{
    /// <inheritdoc />
    internal class RegKeySettingsHelper : IRegKeySettingsHelper
    {
        /// <inheritdoc />
        public bool GetBoolRegKeySetting(string keyPath, string keyName, bool defaultValue)
        {
            return RegistryHelper.GetRegistryBoolSetting(keyPath, keyName, defaultValue);
        }
    }
}
