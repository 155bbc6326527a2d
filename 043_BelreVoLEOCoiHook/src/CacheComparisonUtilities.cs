/*
 * Compares two caches of values keyed by string codes, one read from a sheet and one from XML, and
 * turns the outcome into string properties for logging and analytics. CompareCaches first checks
 * that both caches hold the same key set, then compares each value pair through
 * CompareCacheValues. CompareCacheValues handles two-dimensional arrays, one-dimensional arrays
 * and scalars, and relies on FqlValueEquals, which also treats a boxed int and a boxed long of the
 * same number as equal. The resulting CacheCompareResult is passed to GenerateCompareResultParams,
 * which builds a property dictionary and, when the caches differ, writes truncated mismatch
 * details as warnings to the log.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;

using BelreVo.Utilities.Atlas;

using Newtonsoft.Json;

namespace BelreVo.LEO.CoiHook
{
    /// <summary>
    /// Static collection of methods to compare data cache values located in sheets (Excel) versus XML.
    /// </summary>
    internal static class CacheComparisonUtilities
    {
        /// <summary>
        /// Stateless comparer shared by every call; used only for the one-dimensional array
        /// comparison.
        /// </summary>
        private static readonly FqlValueEqualityComparer fqlValueComparer = new FqlValueEqualityComparer();
        /// <summary>
        /// Cap on each property value; the mismatch data written to the log may run to twice this.
        /// </summary>
        private const int MaxFieldLength = 500;

        /// <summary>
        /// The outcome of comparing two caches.
        /// </summary>
        internal enum CompareResult
        {
            NotEqual = 0,
            Equal = 1,
        }

        /// <summary>
        /// Constructor takes the sheet value before the XML value, while ToString prints the XML
        /// value first.
        /// </summary>
        internal class CacheMismatch
        {
            public readonly string Code;
            public readonly object XmlValue;
            public readonly object SheetValue;

            public CacheMismatch(string code, object sheetValue, object xmlValue)
            {
                Code = code;
                XmlValue = xmlValue;
                SheetValue = sheetValue;
            }

            public override string ToString()
            {
                // Each value goes through ValueToString, so it is capped at 125 characters and a
                // null value prints as empty.
                return Code + " | XML:" + ValueToString(XmlValue) + " | Sheet:" + ValueToString(SheetValue);
            }
        }

        internal class CacheCompareResult
        {
            public readonly CompareResult Type;
            public readonly ReadOnlyDictionary<string, object> XmlOnly; // Xml items not in the sheet
            public readonly ReadOnlyDictionary<string, object> SheetOnly; // sheet items not in Xml
            public readonly ReadOnlyCollection<CacheMismatch> Mismatches; // code, xmlValue, sheetValue
            public readonly long CompareTimeInMs;
            public readonly int FormulaCount;

            /// <summary>
            /// Collections passed as null stay null, so an Equal result carries null for all three.
            /// </summary>
            public CacheCompareResult(CompareResult result, long compareTime, int formulaCount, IList<CacheMismatch> mismatches = null, IDictionary<string, object> xmlOnly = null, IDictionary<string, object> sheetOnly = null)
            {
                this.Type = result;
                this.CompareTimeInMs = compareTime;
                this.FormulaCount = formulaCount;
                this.Mismatches = (mismatches == null ? null : new ReadOnlyCollection<CacheMismatch>(mismatches));
                this.XmlOnly = (xmlOnly == null ? null : new ReadOnlyDictionary<string, object>(xmlOnly));
                this.SheetOnly = (sheetOnly == null ? null : new ReadOnlyDictionary<string, object>(sheetOnly));
            }
        }

        internal class FqlValueEqualityComparer : IEqualityComparer<object>
        {
            public bool Equals(object x, object y)
            {
                return CacheComparisonUtilities.FqlValueEquals(x, y);
            }

            /// <summary>
            /// Enumerable.SequenceEqual calls only Equals, so this hash is not consulted in the
            /// array comparison.
            /// </summary>
            public int GetHashCode(object obj)
            {
                return obj.GetHashCode();
            }
        }

        internal static CacheCompareResult CompareCaches(Dictionary<string, object> sheetCache, Dictionary<string, object> xmlCache)
        {
            var watch = Stopwatch.StartNew();
            var mismatches = new List<CacheMismatch>();
            Dictionary<string, object> onlyInSheet, onlyInXml;

            // Same key set test: for sheet {A,B} and XML {A,C}, counts are both 2 but the
            // intersection has 1 key, so values are not compared.
            if ((sheetCache.Count == xmlCache.Count)
                && (sheetCache.Keys.Intersect(xmlCache.Keys).Count() == sheetCache.Count))
            {
                // we can also do an element by element comparison

                foreach (string key in sheetCache.Keys)
                {
                    // Values are compared only when the key sets match; otherwise Mismatches ends
                    // up null and only the one-sided sets are reported.
                    if (!CompareCacheValues(sheetCache[key], xmlCache[key]))
                    {
                        mismatches.Add(new CacheMismatch(key, sheetCache[key], xmlCache[key]));
                    }
                }

                if (mismatches.Count == 0)
                {
                    // FormulaCount is the sheet's entry count in every outcome.
                    return new CacheCompareResult(CompareResult.Equal, watch.ElapsedMilliseconds, sheetCache.Count);
                }
            }

            // When the keys matched but values differed, both differences are empty and therefore
            // come back null.
            onlyInSheet = OnlyInFirst(sheetCache, xmlCache);
            onlyInXml = OnlyInFirst(xmlCache, sheetCache);

            return new CacheCompareResult(
                result: CompareResult.NotEqual,
                compareTime: watch.ElapsedMilliseconds,
                formulaCount: sheetCache.Count,
                mismatches: (mismatches.Count > 0 ? mismatches : null),
                xmlOnly: onlyInXml,
                sheetOnly: onlyInSheet);
        }

        /// <summary>
        /// Returns null rather than an empty dictionary, which is what the result's null checks
        /// expect.
        /// </summary>
        private static Dictionary<string, object> OnlyInFirst(Dictionary<string, object> first, Dictionary<string, object> second)
        {
            Dictionary<string, object> result = first.Keys
                .Except(second.Keys)
                .ToDictionary(item => item, item => first[item]);

            return ((result.Count > 0) ? result : null);
        }

        #region Support methods

        /// <summary>
        /// The object[,] test must come first; a two-dimensional array is not an object[], so it
        /// would otherwise fall to the scalar branch.
        /// </summary>
        internal static bool CompareCacheValues(object a, object b)
        {
            if ((a == null) || (b == null))
            {
                // Two nulls are equal; exactly one null is unequal.
                return a == b;
            }

            if (a is object[,])
            {
                if (!(b is object[,]))
                {
                    return false;
                }

                var a2 = a as object[,];
                var b2 = b as object[,];

                int rows = a2.GetLength(0);

                if (b2.GetLength(0) != rows)
                {
                    return false;
                }

                for (int i = 0; i < rows; i++)
                {
                    // Columns are checked inside the row loop, so with zero rows the widths are
                    // never compared and two row-less arrays count as equal.
                    int cols = a2.GetLength(1);

                    if (b2.GetLength(1) != cols)
                    {
                        return false;
                    }

                    for (int j = 0; j < a2.GetLength(1); j++)
                    {
                        // A null cell matches only a null cell.
                        if (a2[i, j] == null)
                        {
                            if (b2[i, j] != null)
                            {
                                return false;
                            }
                        }
                        else if (!a2[i, j].FqlValueEquals(b2[i, j]))
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            else if (a is object[])
            {
                if (!(b is object[]))
                {
                    return false;
                }

                var arrayA = a as object[];
                var arrayB = b as object[];

                // Lengths must match, then elements pair up through FqlValueEquals; nested arrays
                // are equal only if they are the same instance.
                return arrayA.SequenceEqual(arrayB, fqlValueComparer);
            }
            else
            {
                return a.FqlValueEquals(b);
            }
        }

        /// <summary>
        /// Equals first covers same type and value; e.g. int 5 vs long 5L fails Equals, then both
        /// convert to 5 and match, while double 5.0 vs int 5 stays unequal.
        /// </summary>
        private static bool FqlValueEquals(this object a, object b)
        {
            if ((a == null) || (b == null))
            {
                return a == b;
            }

            if (a.Equals(b))
            {
                return true;
            }

            if (((a is long) && (b is int)) || ((a is int) && (b is long)))
            {
                // compare a boxed int and a boxed long as 64-bit integers

                try
                {
                    return Convert.ToInt64(a) == Convert.ToInt64(b);
                }
                catch
                {
                }
            }

            return false;
        }

        internal static Dictionary<string, string> GenerateCompareResultParams(CacheCompareResult result)
        {
            // Serializes to e.g. {"tm":12,"fc":40}; the "@JSON:" prefix marks the value as JSON
            // rather than text.
            var leo = new { tm = result.CompareTimeInMs, fc = result.FormulaCount };
            var props = new Dictionary<string, string>
            {
                { "usageEvent", "Leo.CacheCompare" },
                { "leo", "@JSON:" + JsonConvert.SerializeObject(leo) },
            };

            switch (result.Type)
            {
                case CompareResult.NotEqual:
                    AddMismatchDetails(props, result);

                    props.Add("compareResult", "Mismatch");
                    break;
                case CompareResult.Equal:
                    props.Add("compareResult", "Match");
                    break;
                default:
                    // Reached only if an undefined enum value was cast into Type.
                    props.Add("compareResult", "Unexpected: " + result.Type.ToString());
                    break;
            }

            return props;
        }

        // parameters used for analytics & logging
        private static void AddMismatchDetails(Dictionary<string, string> props, CacheCompareResult result)
        {
            if (result.Mismatches != null)
            {
                // Uses CacheMismatch.ToString, one mismatch per line.
                string results = String.Join("\n", result.Mismatches);
                string codesList = String.Join("\n", result.Mismatches.Select(m => m.Code));
                string numMismatches = result.Mismatches.Count.ToString();

                // The count also gets the "@JSON:" prefix so it is carried as a JSON number.
                props.Add("mismatches", "@JSON:" + numMismatches);
                props.Add("mismatchCodes", CutAtMax(codesList));
                props.Add("mismatchData", CutAtMax(results));

                Log.Warn("Mismatches in cache comparison: " + numMismatches + " mismatches.  Codes: " + CutAtMax(codesList));
                // The log keeps up to 1000 characters of data, double the property limit.
                Log.Warn("Mismatch data: " + Left(results, MaxFieldLength * 2));
            }

            if (result.SheetOnly != null)
            {
                // The same 500-character string feeds both the property and the log.
                props.Add("onlyInSheet", DictionaryToString(result.SheetOnly));

                Log.Warn("Mismatches only in sheet: " + DictionaryToString(result.SheetOnly));
            }

            if (result.XmlOnly != null)
            {
                props.Add("onlyInXml", DictionaryToString(result.XmlOnly));

                Log.Warn("Mismatches only in Xml: " + DictionaryToString(result.XmlOnly));
            }
        }

        private static string CutAtMax(string s)
        {
            return Left(s, MaxFieldLength);
        }

        private static string Left(string s, int numberOfChars)
        {
            // Only shortens; shorter strings come back unchanged, without padding.
            if (s.Length > numberOfChars)
            {
                return s.Substring(0, numberOfChars);
            }
            else
            {
                return s;
            }
        }

        private static string DictionaryToString(IDictionary<string, object> items)
        {
            // One "key|value" line per entry; the whole joined string, not each line, is capped at
            // 500.
            return CutAtMax(String.Join("\n", items.Select(kv => kv.Key + "|" + ValueToString(kv.Value))));
        }

        private static string StripNewlines(string input)
        {
            // Only CRLF pairs are removed; a lone "\n" survives, so an entry can still span lines.
            return input.Replace("\r\n", "");
        }

        private static string ValueToString(object value)
        {
            try
            {
                return Left(
                    StripNewlines(
                        value.GetType().IsArray
                            ? ArrayToString(value)
                            : value.ToString()),
                    125);
            }
            catch
            {
                // A null value makes GetType throw, so nulls land here and print as an empty
                // string.
                return "";
            }
        }

        private static string ArrayToString(object o)
        {
            // Casting an Array enumerates every element row by row, so a 2x2 {{1,2},{3,4}} prints
            // as "1,2,3,4" and its shape is lost.
            return String.Join(",", ((Array)o).Cast<object>().ToList());
        }

        #endregion
    }
}
