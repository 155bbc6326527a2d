/*
 * Shared string keys and names for settings storage: data and metadata key prefixes, the metadata
 * keys built from them, and the default section name and base path. DefaultSectionName and
 * AtlasSettingsSection hold the same value.
 */
namespace BelraFen
{
    public static class Constants
    {
        public const string DataPrefix = "Data/";
        public const string MetadataPrefix = "Metadata/";
        public const string Timestamp = MetadataPrefix + "LastUpdate";
        public const string GroupName = MetadataPrefix + "Group";

        public const string DefaultSectionName = "ATLAS_OFFLINE_SETTINGS_V1_01";
        public const string DefaultBasePath = "/public/belrevo/";

        public const string AtlasSettingsSection = "ATLAS_OFFLINE_SETTINGS_V1_01";
    }
}
