/*
 * Reports whether the AuthType value in the registry disagrees with the OAuth flag returned by an
 * in-process COM object. The COM answer is read once per process through a Lazy and then cached.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.Environment;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    internal static class AuthTypeMismatchDetector
    {
        static readonly Guid ClsidExecutor = new Guid("10CD9296-4E9C-499F-8449-0F7C86470A9D");

        static readonly System.Lazy<bool> ResolvedIsOAuthEnabled = new System.Lazy<bool>(ReadResolvedAuthType);

        public static bool HasMismatch()
        {
            try
            {
                // A missing AuthType setting defaults to "OTP" and counts as not OAuth; only
                // "OAUTH", in any letter case, counts as OAuth.
                bool registryIsOAuth = string.Equals(
                    RegistryHelper.GetRegistryStringSetting("Setup", "AuthType", "OTP"), 
                    "OAUTH", 
                    StringComparison.OrdinalIgnoreCase);

                // Any failure, including a COM failure surfacing from the Lazy (which by default
                // caches the thrown exception), is logged and reported as no mismatch.
                return ResolvedIsOAuthEnabled.Value != registryIsOAuth;
            }
            catch (Exception e)
            {
                Log.Error(e);
                return false;
            }
        }

        static bool ReadResolvedAuthType()
        {
            IAuthTypeProviderDS provider = null;
            try
            {
                provider = CoCreateInstanceInProc.Create<IAuthTypeProviderDS>(ClsidExecutor);
                provider.IsOAuthEnabled(out bool enabled);
                return enabled;
            }
            finally
            {
                // The COM reference is released whether or not IsOAuthEnabled succeeded.
                if (provider != null)
                {
                    Marshal.ReleaseComObject(provider);
                }
            }
        }
    }
}
