/*
 * Answers whether the user holds a named right. CaccessInfo checks a caccess set whose meaning
 * depends on the in-house flag. ApvInfo checks an explicit set or falls back to the
 * product-validity service.
 */
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.MenuResource
{
    public abstract class UserRightsInfo
    {
        public abstract bool HasAccess(string token);

        public bool IsInhouse { get; set; }
    }

    public class CaccessInfo : UserRightsInfo
    {
        private readonly HashSet<string> _list;
        public CaccessInfo(HashSet<string> list, bool inhouse)
        {
            _list = list;
            IsInhouse = inhouse;
        }

        public bool isInhouse()
        {
            return IsInhouse;
        }

        /// <summary>
        /// In-house users hold every token except those listed with a leading minus; other users
        /// hold only tokens listed as they are. Example: in-house with {"-X"} denies X and allows
        /// Y, while external with {"X"} allows X and denies Y.
        /// </summary>
        public override bool HasAccess(string token)
        {
            string requestedCaccess = token;
            // Non employee is not expected to have this caccess. Thus we assume they have access to every ribbon item 
            // which does not have this caccess assigned.
            return IsInhouse ? !_list.Contains("-" + requestedCaccess) : _list.Contains(requestedCaccess);
        }
    }

    public class ApvInfo : UserRightsInfo
    {
        private readonly HashSet<string> _Apvlist;
        public ApvInfo(HashSet<string> list, bool inhouse)
        {
            _Apvlist = list;
            IsInhouse = inhouse;
        }


        public override bool HasAccess(string token)
        {
            string requestedApv = token;

            // A null list means no explicit grant set was given, so each token is looked up live.
            return _Apvlist != null
                ? _Apvlist.Contains(requestedApv)
                : AtlasProductValidity.IsAtlasFeatureActive(requestedApv);
        }
    }


}
