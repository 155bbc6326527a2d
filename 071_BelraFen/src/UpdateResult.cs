/*
 * UpdateContext bundles a sync's input, and UpdateResult reports whether the sync changed anything
 * and which settings or sections it produced.
 */
namespace BelraFen
{
    public class UpdateContext
    {
        public Context Context;
        public ISettingsStore Store;
        public bool? PromptForLogin;
    }
    public class UpdateResult
    {
        public bool WasUpdated;
        public CombinedSettingList NewSettings;
        public SettingsSection NewDefaults;
        public SettingsSection NewCustomizations;
    }
}
