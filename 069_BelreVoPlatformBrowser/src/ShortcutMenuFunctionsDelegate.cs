namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Supplies shortcut data and opens the shortcut manager.
    /// </summary>
    public interface ShortcutMenuFunctionsDelegate
    {
        /// <summary>
        /// This function is called when the API to get the shortcuts is called
        /// </summary>
        /// <returns>an array of objects where each item is a dictionary containing "caption" and "keyCombo"</returns>
        object[] GetShortcuts();

        /// <summary>
        /// Launches the shortcut manager
        /// </summary>
        void LaunchShortcutManager();
    }
}
