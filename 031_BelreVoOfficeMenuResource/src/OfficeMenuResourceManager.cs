/*
 * Serves the pruned ribbon, Outlook ribbon and action map XML, plus the global settings XML,
 * through static methods. These share lazily computed values: credentials, upper-cased user name
 * and serial, a morphed flag, the cache directory and a single PruneArgs. Each Lazy uses the
 * default thread-safe mode, so every value is computed once even when a background thread asks
 * first. GetXmlAndUpdateCache chooses between building fresh XML and serving the disk cache, and
 * hands cache maintenance to a new thread so the caller never waits for it.
 */
using System;
using System.Linq;
using System.Threading;
using BelreVo.Interop.OfficeMenuResource;
using BelreVo.Platform.DataServices;
using BelreVo.Utilities.Atlas;
using Log = BelreVo.Utilities.Atlas.Log;
using UserInformation = BelreVo.Utilities.Atlas.UserInformation;

namespace BelreVo.Office.MenuResource
{
    using System;

    public static class OfficeMenuResourceManager
    {
        private static readonly Lazy<string> _fendemexVersion = new Lazy<string>(() => UserInformation.FendemexVersion);

        private static readonly Lazy<string> _cacheDir = new Lazy<string>(() => GetCacheDir());


        /// <summary>
        /// One PruneArgs instance serves every call and every background thread, so values written
        /// into it, such as the Office version, persist between calls.
        /// </summary>
        private static readonly Lazy<PruneArgs> _prunArgs = new Lazy<PruneArgs>(() => GetPruneArgs());

        private static readonly Lazy<BelreVoCredentials> _credentials = new Lazy<BelreVoCredentials>(() => GetCredentials());

        private static readonly Lazy<string> _username = new Lazy<string>(() => GetUsername());

        private static readonly Lazy<string> _serial = new Lazy<string>(() => GetSerial());

        private static readonly Lazy<bool> _isMorphed = new Lazy<bool>(() => IsMorphed());

        public static string GetOfficeRibbonXml(string officeVersion)
        {
            return GetXmlAndUpdateCache(new OfficeRibbonResource(officeVersion, _cacheDir.Value, ResourceInfo.MainRibbonResourceInfo));
        }

        public static string GetOfficeActionMapXml()
        {
            return GetXmlAndUpdateCache(new OfficeActionMapResource(_cacheDir.Value));
        }

        public static string GetOutlookSpecificRibbonXml(string officeVersion, OutlookResource resourceType)
        {
            var info = GetOutlookResourceInfo(resourceType);
            return GetXmlAndUpdateCache(new OfficeRibbonResource(officeVersion, _cacheDir.Value, info));
        }

        public static string GetOfficeGlobalSettingsXml()
        {
            var osr = new OfficeGlobalSettingResource();
            return osr.GetResource();
        } 

        // Fetch ribbon resource, force update cache if necessary
        private static string GetXmlAndUpdateCache(OfficePrunableResourceWithCache resource)
        {
            try
            {
                // A disabled cache or morphed credentials skip reading and writing the cache
                // entirely.
                if (resource.CacheDisabled() || _isMorphed.Value)
                {
                    return resource.GetResource(_prunArgs.Value);
                }

                string output;
                bool read = resource.ReadCache(out output);
                if (read)
                {
                    // Cache exists, start a another thread to update if needed
                    Log.Debug("Start update " + resource.ResourceName + " cache in another thread...");
                    // The caller gets the cached text at once; any rewrite done by the refresh is
                    // seen only by later calls.
                    var ts = new ThreadStart(() => UpdateValidCache(resource));
                    var t = new Thread(ts);
                    t.Start();
                }
                else
                {
                    // No cache exist, create ribbon resource, update cache in another thread.
                    Log.Warn("Failed to read " + resource.ResourceName + " cache, start to fetch resource from somewhere else...");
                    output = resource.GetResource(_prunArgs.Value);
                    Log.Debug("Start update " + resource.ResourceName + " ribbon cache in another thread...");

                    // The freshly built text is returned without waiting for the write, and
                    // DeleteAndWriteCache skips an empty result.
                    var ts = new ThreadStart(() => resource.DeleteAndWriteCache(output));
                    var t = new Thread(ts);
                    t.Start();
                }

                return output;
            }
            catch (Exception e)
            {
                Log.Error("Failed to get " + resource.ResourceName + " ribbon resource, an empty string will be returned", e);
                return "";
            }
        }

        private static ResourceInfo GetOutlookResourceInfo(OutlookResource resourceType)
        {
            // Any value other than EMail, including undefined ones, selects the appointment
            // resource.
            switch (resourceType)
            {
                case OutlookResource.EMail:
                    return ResourceInfo.OutlookEmailResourceInfo;
                case OutlookResource.Appointment:
                default:
                    return ResourceInfo.OutlookAppointmentResourceInfo;
            }
        }

        private static void UpdateValidCache(OfficePrunableResourceWithCache resource)
        {
            // The catch keeps an exception from escaping the thread unhandled, which in .NET would
            // end the process.
            try
            {
                resource.UpdateValidCache(_prunArgs.Value);
            }
            catch (Exception e)
            {
                Log.Error("Failed to update current cache", e);
            }
        }

        private static string GetUsername()
        {
            // Null credentials fall back to the fixed default, so the cache path and prune args
            // still get a value.
            if (_credentials.Value != null)
            {
                return _credentials.Value.UserName.ToUpperInvariant();
            }
            return Constants.DefaultUsername;
        }

        private static string GetSerial()
        {
            if (_credentials.Value != null)
            {
                return _credentials.Value.Serial.ToUpperInvariant();
            }
            return Constants.DefaultSerial;
        }

        private static bool IsMorphed()
        {
            return _credentials.Value != null && _credentials.Value.CredentialsType == CredentialsType.Morphed;
        }

        private static PruneArgs GetPruneArgs()
        {
            return new PruneArgs(new UserInfo(_username.Value, _serial.Value, _isMorphed.Value));
        }

        private static string GetCacheDir()
        {
            // With user "ab", serial "x1" and version "7" the result is "\AB-X1\7"; without
            // credentials it is "\USERNAME-SERIAL\7". Upper-casing keeps the path independent of
            // letter case.
            string version = _fendemexVersion.Value;
            if (_credentials.Value != null)
            {
                return @"\" + _credentials.Value.UserName.ToUpperInvariant() + "-" + _credentials.Value.Serial.ToUpperInvariant() +
                        @"\" + version;
            }

            return @"\" + Constants.DefaultUsername + @"-" + Constants.DefaultSerial + @"\" +
                    version;        
        }

        // noexcept
        private static BelreVoCredentials GetCredentials()
        {
            // Failures return null, which every caller treats as absent credentials and answers
            // with defaults.
            try
            {
                var credUtil = new BelreVoUserCredentialsService();
                return credUtil.GetEffectiveCredentials();
            }
            catch (Exception e)
            {
                Log.Error("Failed to get credentials of current user", e);
                return null;
            }
        }
    }
}
