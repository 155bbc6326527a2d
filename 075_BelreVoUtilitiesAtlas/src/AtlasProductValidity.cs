/*
 * Answers whether a named feature is active by looking it up in a comma-separated list that a COM
 * office service returns for a fixed key, and keeps the parsed list in a static dictionary. The
 * wrapper forwards to the static methods behind an interface. Once a non-empty list is cached,
 * calls read only the cache unless forceNewValue is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using BelreVo.Interop.AtlasResourceHelper;

namespace BelreVo.Utilities.Atlas
{
    public class AtlasProductValidityWrapper : IAtlasProductValidity
    {
        public bool IsAtlasFeatureActive(string atlasFeature)
        {
            return AtlasProductValidity.IsAtlasFeatureActive(atlasFeature);
        }

        public bool IsAtlasFeatureActive(string atlasFeature, bool forceNewValue)
        {
            return AtlasProductValidity.IsAtlasFeatureActive(atlasFeature, forceNewValue);
        }
    }

    public static class AtlasProductValidity
    {
        private static Dictionary< string, bool > _featureDictionary = new();
        private const string ValidProducts = "ATLAS_PRODUCT_VALIDITY";

        public static bool IsAtlasFeatureActive(string atlasFeature)
        {
            return IsAtlasFeatureActive(atlasFeature, false);
        }

        public static bool IsAtlasFeatureActive(string atlasFeature, bool forceNewValue)
        {
            // The service object is created on every call, even when the cache answers, and is
            // released in the finally block.
            var atlasOfficeService = CoCreateInstanceInProc.Create<IOfficeService>(typeof(OfficeServiceClass).GUID);

            try
            {
                // A cache with no entries counts as unfilled, so an empty list from the service
                // means the next call asks the service again.
                if (!forceNewValue && _featureDictionary.Count != 0)
                {
                    return _featureDictionary.ContainsKey(atlasFeature) && _featureDictionary[atlasFeature];
                }

                var atlasValidProducts = atlasOfficeService.Get(ValidProducts, forceNewValue);

                if (atlasValidProducts.Length > 0)
                {
                    _featureDictionary.Clear();
                    // E.g. "A,B" becomes {A: true, B: true}, so membership alone decides; lookups
                    // are case-sensitive, and a repeated name such as "A,A" makes ToDictionary
                    // throw.
                    _featureDictionary = atlasValidProducts.Split(',').ToDictionary(apvKey => apvKey, apvKey => true);
                    return _featureDictionary.ContainsKey(atlasFeature) && _featureDictionary[atlasFeature];
                }
                return false;
            }
            finally
            {
                if (Marshal.IsComObject(atlasOfficeService)) Marshal.ReleaseComObject(atlasOfficeService);
            }
        }

        public static bool IsInhouseUser => IsAtlasFeatureActive("InternalUser");
    }
}
