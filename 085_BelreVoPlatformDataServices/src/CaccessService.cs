/*
 * Deprecated facade over AlvatecAdminService for code checks and super-client lookups. Each public
 * pair is one overload with a maxCacheAge and one without. The one without passes null, so a
 * refetch happens only while the shared cache is empty. Only AlvatecAdminException is caught and
 * converted; any other exception passes through unchanged.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Platform.DataServices
{
    /// <summary>
    /// Kept so callers that catch this type still work; it always carries the AlvatecAdminException
    /// as its inner exception and an empty message.
    /// </summary>
    [Obsolete("DownloadException has been deprecated, use AlvatecAdminException instead")]
    public class DownloadException : Exception
    {
        public DownloadException(string message) : base(message) { }
        public DownloadException(string message, Exception innerException) : base(message, innerException) { }
    }

    /// <summary>
    /// Thin wrapper over AlvatecAdminService; every failure from it surfaces as DownloadException
    /// with the original as the inner exception.
    /// </summary>
    [Obsolete("CaccessService has been deprecated, use AlvatecAdminService instead")]
    public class CaccessService
    {
        /// <summary>
        /// Each CaccessService gets its own service object, but the cache behind it is static, so
        /// all instances read and fill the same payload.
        /// </summary>
        private readonly AlvatecAdminService alvatecAdminService = new AlvatecAdminService();

        public IEnumerable<string> GetCodes(TimeSpan maxCacheAge)
        {
             return GetCodesImpl(maxCacheAge);                                       
        }

        public IEnumerable<string> GetCodes()
        {
            return GetCodesImpl(null);
        }

        private IEnumerable<string> GetCodesImpl(TimeSpan? maxCacheAge)
        {
            try
            {
                // Codes is read inside the try, which forces the lazy parse there. A bad-JSON
                // AlvatecAdminException from that parse is therefore converted too.
                return alvatecAdminService.GetCAccessInfo(maxCacheAge).Codes;
            }
            catch(AlvatecAdminException ex)
            {
                throw new DownloadException("", ex);
            }
        }

        public bool HasCode(string code, TimeSpan maxCacheAge)
        {
            return HasCodeImpl(code, maxCacheAge);
        }

        public bool HasCode(string code)
        {
            return HasCodeImpl(code, null);
        }

        private bool HasCodeImpl(string code, TimeSpan? maxCacheAge)
        {
            try
            {
                return alvatecAdminService.GetCAccessInfo(maxCacheAge).HasCode(code);
            }
            catch (AlvatecAdminException ex)
            {
                throw new DownloadException("", ex);
            }
        }

        public bool HasSuperClientAccess(TimeSpan maxCacheAge)
        {
            return HasSuperClientAccessImpl(maxCacheAge);
        }

        public bool HasSuperClientAccess()
        {
            return HasSuperClientAccessImpl(null);
        }

        private bool HasSuperClientAccessImpl(TimeSpan? maxCacheAge)
        {
            try
            {
                return alvatecAdminService.GetSuperClientInfo(maxCacheAge).HasSuperClientAccess;
            }
            catch (AlvatecAdminException ex)
            {
                throw new DownloadException("", ex);
            }
        }

        public bool GetSuperClientNames(TimeSpan maxCacheAge, out IEnumerable<string> superClientNames)
        {
            return GetSuperClientNamesImpl(maxCacheAge, out superClientNames);
        }

        public bool GetSuperClientNames(out IEnumerable<string> superClientNames)
        {
            return GetSuperClientNamesImpl(null, out superClientNames);
        }

        /// <summary>
        /// superClientNames is only assigned in the try, which is allowed because the catch always
        /// throws. The result is true only when names are non-null, and SuperClientInfo gives
        /// non-null names only when the 00SC code check passes.
        /// </summary>
        private bool GetSuperClientNamesImpl(TimeSpan? maxCacheAge, out IEnumerable<string> superClientNames)
        {
            try
            {
                var result = alvatecAdminService.GetSuperClientInfo(maxCacheAge);
                superClientNames = result.SuperClientNames;
            }
            catch (AlvatecAdminException ex)
            {
                throw new DownloadException("", ex);
            }
            return superClientNames != null;
        }

        /// <summary>
        /// Static, so it reflects the last store made by any instance of AlvatecAdminService.
        /// </summary>
        public DateTime? LastUpdated { get { return AlvatecAdminService.LastUpdated; } }
    }
}
