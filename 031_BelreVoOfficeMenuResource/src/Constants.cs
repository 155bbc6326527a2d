using System;

namespace BelreVo.Office.MenuResource
{
    public static class Constants
    {
        // XML namespace
        public const string XmlNameSpaceUri = "http://www.w3.org/2001/XInclude";

        // XML attribute
        public const string Href = "href";

        // Resource Name
        public const string ResourceFilePrefix = "BelreVo.Office.MenuResource.aom.";

        // External XML file
        public const string AomExternalSection = "AOMExternalSection";

        // New external file artifacts should also be included in OfficeAddin/OfficeResources.vcxproj 
        // as an EmbeddedResource
        public const string RibbonFileName = "atlas_office_menu.xml";
        public const string ActionMapFileName = "atlas_action_map.xml";

        public const string OutlookEmailRibbonFileName = "atlas_outlook_email_ribbon.xml";

        public const string OutlookAppointmentRibbonFileName = "atlas_outlook_appointment_ribbon.xml";

        public const string OfficeGlobalSettingFileName = "atlas_office_global_settings.xml";

        // Xml Nodes
        public const string Epoch = "01/01/1970 00:00:00";
        /// <summary>
        /// Base for License.ConvertToUnixTime; it is UTC so that the seconds count does not depend
        /// on the local time zone.
        /// </summary>
        public static readonly DateTime EpochTimeUtc = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        // Xml Attributes
        public const string VersionSets = "versionSets";
        public const string ValidOfficeVersions = "validPCOfficeVersions";
        public const string CaptionContains = "CaptionContainsProperties";
        public const string Label = "label";
        public const string Caption = "Caption";

        // Xml Value
        public const string DefaultUsername = "USERNAME";
        public const string DefaultSerial = "SERIAL";

        // Set Branching
        public const string AndSet = "and-set";
        public const string OrSet = "or-set";

        // License branching
        public const string ExpireIn = "ExpiresIn";
        public const string WarnIn = "WarnIn";

        /// <summary>
        /// Both values are parsed with the invariant culture, so they must keep a dot as the
        /// decimal separator.
        /// </summary>
        public const string DefaultExpireDays = "30.007"; // 30 days away from today
        public const string DefaultWarnDays = "20"; // 20 days away from today

        // Internal Users branching
        public const string InternalUsers = "InternalUsersOnly";

        // Custom Toolbar branching
        public const string ToolBar = "customToolbar";
        public const string Default = "Default";

        // Atlas Version branching
        public const string AtlasVersion = "atlasVersion";

        // Apv
        public const string APV = "apv";

        // Caccess
        public const string Caccess = "caccess";

        // Atlas Features
        public const string AtlasFeature = "atlasFeature";

        // Node Logic
        public const string NodeLogic = "nodeLogical";

        // Node Logic Value
        public const string Or = "or";

        public const string And = "and";

        public const string RequireOfficePIA = "requireOfficePIA";
        public const string CheckDotNetVersion = "checkDotNetVer";

        // XPath
        public const string CustomToolBarNodesXPath = @".//*[@customToolbar]/*";

        /// <summary>
        /// The "attr" placeholder is expected to be replaced with a real attribute name before the
        /// query is run.
        /// </summary>
        public const string XPath = @"./descendant::*[@attr]";

        // XPath to find redundant nodes from ribbon resource
        public const string RedundantNodesXPath = "//AOMExternalSection";

        // Office cache directory
        public const string OfficeDiskCacheDir = "OFFICE_RESOURCES_CACHE";

        // Ribbon cache
        public const string RibbonResourceName = "MAIN_RIBBON";
        public const string ActionMapResourceName = "ACTION_MAP";
        public const string OutlookEmailResourceName = "OUTLOOK_EMAIL";
        public const string OutlookAppointmentResourceName = "OUTLOOK_APPOINTMENT";

        // Ribbon cache's sub-directory
        public const string RibbonCacheSubDir = "OFFICE_RIBBON_CACHE";

        // Registry
        // Registry key path
        public const string OfficeIntegrationPath = "OfficeIntegration";

        // Registry key name
        public const string DisableOfficeCacheSetting = "DisableOfficeCache";
        /// <summary>
        /// Each resource has its own flag, so invalidating one cache leaves the others readable.
        /// </summary>
        public const string RibbonCacheValidSetting = "RibbonCacheValid";
        public const string ActionMapCacheValidSetting = "ActionMapCacheValid";
        public const string OutlookEmailRibbonCacheValidSetting = "OutlookEmailRibbonCacheValid";
        public const string OutlookAppointmentRibbonCacheValidSetting = "OutlookAppointmentRibbonCacheValid";
    }
}
