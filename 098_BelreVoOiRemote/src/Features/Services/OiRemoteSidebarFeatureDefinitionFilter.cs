/*
 * Keeps only feature definitions shown as sidebars that the given host app supports and whose
 * product-validity key, if any, is active. Filtering is deferred through Where, so the validity
 * service is queried when the result is enumerated.
 */
using System.Linq;
using System.Collections.Generic;
using BelreVo.OiRemote.Features.Interfaces;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.Features.Options;
using BelreVo.OiRemote.Features.Wrappers;
using BelreVo.OiRemote.HostContext.Enums;

namespace BelreVo.OiRemote.Features.Services
{
    public class OiRemoteSidebarFeatureDefinitionFilter : IOiRemoteSidebarFeatureDefinitionFilter
    {
        private readonly IAtlasProductValidity _atlasProductValidity;

        internal OiRemoteSidebarFeatureDefinitionFilter(IAtlasProductValidity atlasProductValidity)
        {
            _atlasProductValidity = atlasProductValidity;
        }

        public IEnumerable<FeatureDefinition> FilterValidSidebarFeatureDefinitions(IEnumerable<FeatureDefinition> featureDefinitions, HostContextAppType appType)
        {
            return featureDefinitions.Where(feature =>
            {
                if (!(feature.UI is SidebarOptions sidebarOptions))
                    return false;

                return sidebarOptions.SupportedApps.IsSupportedBy(appType)
                    && IsFeatureApvKeySupported(sidebarOptions, appType);
            });
        }

        private bool IsFeatureApvKeySupported(SidebarOptions sidebarOptions, HostContextAppType appType)
        {
            // A key set for this app type wins over the sidebar-wide key. With neither key, the
            // feature passes. For LogoIntern in the Presentation slot, "LogoInternSidebar" is the
            // key checked.
            var featureApvKey = sidebarOptions.SupportedApps.GetByAppType(appType)?.ApvKey ?? sidebarOptions.ApvKey;

            return featureApvKey == null || _atlasProductValidity.IsAtlasFeatureActive(featureApvKey, false);
        }
    }
}
