namespace SDMUtilities.Models
{
    /// <summary>
    /// Where the link settings (XLinkSettings) are read and written, as strings by name.
    /// </summary>
    public interface IStringSettingsStorage
    {
        string GetSetting(string key, string defaultValue = "");

        void SetSetting(string key, string value);
    }
}
