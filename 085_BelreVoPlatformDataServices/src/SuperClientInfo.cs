/*
 * Derives the super-client names and access flag from the raw payload when first read. Names come
 * from the SUPER_CLIENT list only when the payload passes the "00SC" code check, judged with
 * CAccessInfo's employee rules; otherwise they are null. Access also needs that list to exist and
 * be non-empty. Example: a non-employee with "00SC" but no SUPER_CLIENT entries gets null names
 * and no access.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.DataServices
{
    public sealed class SuperClientInfo
    {
        private readonly Lazy<SuperClientInfoData> lazySuperClientInfoData;

        public IEnumerable<string> SuperClientNames
        {
            get { return lazySuperClientInfoData.Value.SuperClientNamesData; }
        }

        public bool HasSuperClientAccess
        {
            get { return lazySuperClientInfoData.Value.HasSuperClientAccessData; }
        }

        internal SuperClientInfo(RawAlvatecAdminData rawAlvatecAdminData)
        {
            lazySuperClientInfoData = new Lazy<SuperClientInfoData>(() =>
            {
                return new SuperClientInfoData(
                    IsSuperClientValid(rawAlvatecAdminData) ? rawAlvatecAdminData.GetRawAlvatecAdminData("SUPER_CLIENT") : null,
                     IsSuperClientValid(rawAlvatecAdminData) &&  rawAlvatecAdminData.GetRawAlvatecAdminData("SUPER_CLIENT") != null &&
                     rawAlvatecAdminData.GetRawAlvatecAdminData("SUPER_CLIENT").Any());
            });
        }

        /// <summary>
        /// Builds a new CAccessInfo on each call, so the lambda above makes the code check twice,
        /// each with its own lazy load.
        /// </summary>
        private bool IsSuperClientValid(RawAlvatecAdminData rawAlvatecAdminData)
        {
            var caccessInfo = new CAccessInfo(rawAlvatecAdminData);
            return caccessInfo.HasCode("00SC");
        }

        private class SuperClientInfoData
        {
            public IEnumerable<string> SuperClientNamesData { get; private set; }
            public bool HasSuperClientAccessData { get; private set; }

            public SuperClientInfoData(IEnumerable<string> superClientNamesData, bool hasSuperClientAccessData)
            {
                this.SuperClientNamesData = superClientNamesData;
                this.HasSuperClientAccessData = hasSuperClientAccessData;
            }
        }
    }
}
