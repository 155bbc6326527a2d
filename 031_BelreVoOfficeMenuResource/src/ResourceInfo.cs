/*
 * Describes the four menu resources this library serves. Each pairs a resource name, the embedded
 * XML file to load and a cache-validity key with its ResourceType. The constructor is private, so
 * the static instances below are the only ones.
 */
using System;

namespace BelreVo.Office.MenuResource
{
    public sealed class ResourceInfo
    {
        public string ResourceName { get; private set; }
        public string FileName { get; private set; }
        
        public string CacheValidKey { get; private set; }

        /// <summary>
        /// A public field, unlike the read-only properties beside it; in this class only the
        /// constructor sets it.
        /// </summary>
        public ResourceType Type;
        public enum ResourceType
        {
            MainRibbon,
            ActionMap,
            OutlookEmail,
            OutlookAppointment
        }

        private ResourceInfo(string resourceName, string fileName, string cacheValidKey, ResourceType type)
        {
            ResourceName = resourceName;
            FileName = fileName;
            CacheValidKey = cacheValidKey;
            Type = type;
        }

        /// <summary>
        /// Every instance has distinct values, so any one of ResourceName, FileName, CacheValidKey
        /// or Type identifies the resource.
        /// </summary>
        public static readonly ResourceInfo MainRibbonResourceInfo = new ResourceInfo(
            "MAIN_RIBBON", "atlas_office_menu.xml", "RibbonCacheValid", ResourceType.MainRibbon);
        public static readonly ResourceInfo ActionMapResourceInfo = new ResourceInfo(
            "ACTION_MAP", "atlas_action_map.xml", "ActionMapCacheValid", ResourceType.ActionMap);
        public static readonly ResourceInfo OutlookEmailResourceInfo = new ResourceInfo(
            "OUTLOOK_EMAIL", "atlas_outlook_email_ribbon.xml", "OutlookEmailRibbonCacheValid", ResourceType.OutlookEmail);
        public static readonly ResourceInfo OutlookAppointmentResourceInfo = new ResourceInfo(
            "OUTLOOK_APPOINTMENT", "atlas_outlook_appointment_ribbon.xml", "OutlookAppointmentRibbonCacheValid", ResourceType.OutlookAppointment);
    }
}
