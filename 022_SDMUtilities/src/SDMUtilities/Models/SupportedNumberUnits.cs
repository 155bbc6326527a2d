/*
 * Maps lower-case scale words to their multipliers, with Default as one shared instance holding
 * hundred through billion. Lookups ignore case. When several units could match, the one returned
 * is the first in Keys enumeration order, not the earliest in the text.
 */
using System.Collections.Generic;
using EvtaTra.Utilities;

namespace SDMUtilities.Models
{
    public class SupportedNumberUnits : Dictionary<string, int>
    {
        private static readonly SupportedNumberUnits _default =
                new SupportedNumberUnits
                    {
                        {"hundred", 100},
                        {"thousand", 1000},
                        {"million", 1000000},
                        {"billion", 1000000000}
                    }
            ;

        public static SupportedNumberUnits Default { get { return _default; } }

        public bool IsUnitSupported(string unit)
        {
            // Trims and lower-cases the input before the lookup; a null unit throws.
            return ContainsKey(unit.Trim().ToLower());
        }

        public string GetFirstUnitMatch(string source,
                                        int startIndex)
        {
            try
            {
                foreach (var unit in Keys)
                {
                    // The search window is exactly one unit long and starts at startIndex, so a
                    // unit matches only if it begins there: in "5 million" with startIndex 2,
                    // million is found. The length check keeps IndexOf's count in range.
                    if ((source.Length - startIndex) >= unit.Length &&
                        source.IndexOf(unit, startIndex, unit.Length, System.StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        return unit;
                    }
                }
                return null;
            }
            catch (System.Exception e)
            {
                // A null source or a negative startIndex throws into this handler, which logs at
                // debug level and returns null.
                Logger.LogDebug("Error happened when trying to get first unit match",e);
                return null;
            }
        }

        public string GetFirstUnitMatch(string source)
        {
            try
            {
                foreach (var unit in Keys)
                {
                    // Searches the whole string, so "two hundred million" returns whichever of
                    // hundred and million comes first in Keys.
                    if (source.IndexOf(unit, 0, source.Length, System.StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        return unit;
                    }
                }
                return null;
            }
            catch (System.Exception e)
            {
                Logger.LogDebug("Error happened when trying to get first unit match", e);
                return null;
            }

        }

        public IList<int> GetSupportedNumericFactors()
        {
            // Distinct multipliers, in Values order.
            IList<int> intValues = new List<int>();
            foreach(var value in Values)
            {
                if (!intValues.Contains(value))
                {
                    intValues.Add(value);
                }
            }
            return intValues;
        }
    }
}
