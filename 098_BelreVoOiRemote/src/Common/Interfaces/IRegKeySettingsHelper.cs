namespace BelreVo.OiRemote.Common.Interfaces
{
    /// <summary>
    /// Reads on/off settings from the registry, such as the tester, debug mode and WebView2 keys in
    /// OiRemoteConstants. Only an integer value of exactly 1 counts as enabled.
    /// </summary>
    internal interface IRegKeySettingsHelper
    {
        /// <summary>
        /// Exposes a simple method (along with validating the Registry value which must be an
        /// int == 1) for UI features to call to read the presence and value of a Registry key
        /// that enables/disables their behavior in true/false fashion.
        /// </summary>
        /// <param name="keyPath">The path, e.g "this\is\the\keypath", to the key</param>
        /// <param name="keyName">The name of the key</param>
        /// <param name="defaultValue">A default value to return if the key or value does not exist</param>
        /// <returns>True if the key exists as a Registry value and its value == 1; False if the key is missing or its value is not 1</returns>
        bool GetBoolRegKeySetting(string keyPath, string keyName, bool defaultValue);
    }
}
