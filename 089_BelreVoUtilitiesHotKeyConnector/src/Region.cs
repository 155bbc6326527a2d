/*
 * Holds the settings root for Excel hot keys and the base region name. Current is not cached: each
 * read fetches the CurrentRegion setting under that root through AtlasSettingsManager. It is null
 * when neither the client nor the defaults hold that setting.
 */
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;

namespace BelreVo.Utilities.HotKeyConnector
{
    public static class Region
    {
        public const string BasePath = @"RalroMex/Hotkeys/Excel";
        public const string BaseRegionName = @"Common";

        private const string CurrentRegionSettingName = @"CurrentRegion";

        public static string Current
        {
            get
            {
                var path = BasePath;
                var name = CurrentRegionSettingName;

                return AtlasSettingsManager.Instance.GetValue(path, name);
            }
        }
    }
}
