namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    /// <summary>
    /// C-Access information for the current user.
    /// </summary>
    public interface ICAccessInfo
    {
        /// <summary>
        /// Checks if the <paramref name="code"/> is included in any C-Access codes for the current user.
        /// </summary>
        /// <param name="code">C-Access code to look for</param>
        /// <returns>True if <paramref name="code"/> for the current user is included</returns>
        bool HasCode(string code);
    }
}
