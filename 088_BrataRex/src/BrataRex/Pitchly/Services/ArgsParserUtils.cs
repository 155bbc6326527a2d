/*
 * Turns a loosely typed JS argument into a nullable bool, so callers can choose their own default
 * when the argument is unusable.
 */
using BelreVo.Utilities.Atlas;
using System;

namespace BrataRex.Pitchly.Services
{
    internal static class ArgsParserUtils
    {
        /// <summary>
        /// This helper method parses any possible bool argument and returns an equivalent <see cref="System.Nullable{Boolean}"/>
        /// </summary>
        public static bool? ParseBoolArg(object arg)
        {
            switch (arg)
            {
                case bool b:
                    return b;
                case string s:
                    {
                        // TryParse accepts "true" or "false" in any letter case, with surrounding
                        // whitespace; "1", "yes" and the empty string fail.
                        if (Boolean.TryParse(s, out var parsedBoolFromString))
                        {
                            return parsedBoolFromString;
                        }

                        break;
                    }
            }

            // Reached for null, numbers, other types and unparseable strings; the error is logged
            // and null is returned.
            Log.Error("Received JS promise registry call with a non boolean argument. A boolean argument is expected.");
            return null;
        }
    }
}
