/*
 * Extends ISettingsClient with reads of the settings under a path and of the defaults.
 */
namespace BelreVo.Utilities.Atlas.Settings
{
    using System.ServiceModel;
    using BelreVo.Interop.AtlasSettings;

    using Newtonsoft.Json;

    public interface IAtlasSettingsClient : ISettingsClient
    {
        SettingList GetSettings(string path);

        SettingList GetDefaults();
    }

}
