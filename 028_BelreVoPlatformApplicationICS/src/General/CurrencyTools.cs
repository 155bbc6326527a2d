using System;
using System.Collections.Generic;
using System.IO;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using Atlas = BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Provides a mechanism for converting between currency names and currency codes.
    /// Information regarding currency names and currency codes is stored in an internally-used
    /// (not for public consumption) xml document stored on each CLD: currencyinfo.xml.
    /// </summary>
    public static class CurrencyTools
    {
        private static readonly string _currencyFileName = "currencyinfo.xml";

        /// <summary>
        /// Convenience static function for returning the local currency name
        /// </summary>
        public static readonly string CurrNameLocal = "Local";

        /// <summary>
        /// Convenience static function for returning the name for Australian Dollar
        /// </summary>
        public static readonly string CurrNameAustralianDollar = "Australian Dollar";

        /// <summary>
        /// Convenience static function for returning the name for British Pounds
        /// </summary>
        public static readonly string CurrNameBritishPound = "British Pound";

        /// <summary>
        /// Convenience static function for returning the name for Canadian Dollar
        /// </summary>
        public static readonly string CurrNameCanadianDollar = "Canadian Dollar";

        /// <summary>
        /// Convenience static function for returning the name for Euro
        /// </summary>
        public static readonly string CurrNameEuro = "Euro";

        /// <summary>
        /// Convenience static function for returning the name for Japanese Yen
        /// </summary>
        public static readonly string CurrNameJapaneseYen = "Japanese Yen";

        /// <summary>
        /// Convenience static function for returning the name for Swiss Francs
        /// </summary>
        public static readonly string CurrNameSwissFranc = "Swiss Franc";

        /// <summary>
        /// Convenience static function for returning the name for U.S. Dollars
        /// </summary>
        public static readonly string CurrNameUSDollar = "U.S. Dollar";

        /// <summary>
        /// Convenience static function for returning the name for Chart Currency
        /// </summary>
        public static readonly string CurrNameChartCurrency = "Chart Currency";

        public delegate string GetCurrencyFile( );

        /// <summary>
        /// Null means the parser reads the configuration file through ConfigFileReader instead of
        /// calling a supplied delegate.
        /// </summary>
        private static GetCurrencyFile currencySourceGetter = null;

        /// <summary>
        /// Replaces both the source delegate and the lazy parser, so the next lookup re-reads and
        /// re-parses using the new source. A null source falls back to reading the configuration
        /// file.
        /// </summary>
        internal static void SetCurrencyInfoSource(GetCurrencyFile newSourceGetter)
        {
            currencySourceGetter = newSourceGetter;
            _currencyInformation = new Atlas.Lazy<CurrencyTextParser>(() =>
            {
                return Initialize();
            });
        }

        /// <summary>
        /// The default loader reads the currency file from configuration on first use;
        /// SetCurrencyInfoSource replaces this field, so a parser built before that call keeps
        /// serving the old data.
        /// </summary>
        private static Atlas.Lazy<CurrencyTextParser> _currencyInformation =
            new Atlas.Lazy<CurrencyTextParser>(() => { return Initialize(); });

        /// <summary>
        /// Internally-used get; property for returning the CurrencyTextParser helper class
        /// </summary>
        private static CurrencyTextParser CurrencyInformation
        {
            // The first access runs Initialize; a parse failure surfaces here as a
            // FormatException, or an ArgumentException when the file cannot be found.
            get { return _currencyInformation.Value; }
        }

        /// <summary>
        /// Takes a currency name and returns the three-letter currency code that represents
        /// that particular currency.
        /// </summary>
        /// <param name="name">The name of the currency to look up.</param>
        /// <returns>The three-letter currency code representing the currency named by the given string.
        /// If the given string does not represent a currency name, then a blank string will be returned.</returns>
        public static string GetCodeFromName(string name)
        {
            return CurrencyInformation.GetCodeFromName(name);
        }

        /// <summary>
        /// Takes a three-letter currency code and returns the name of the corresponding currency
        /// (the opposite of <see cref="GetCodeFromName"/>).
        /// </summary>
        /// <param name="code">The three-letter code of the currency to look up.</param>
        /// <returns>The name of the currency represented by the given three-letter code.
        /// If the given string does not represent a currency code, then a blank string will be returned.</returns>
        public static string GetNameFromCode(string code)
        {
            return CurrencyInformation.GetNameFromCode(code);
        }

        /// <summary>
        /// Returns an IList of strings representing all known three-letter currency codes.
        /// </summary>
        /// <returns>An IList of strings where each item is a three-letter currency code.</returns>
        public static IList<string> GetAllCurrCodes()
        {
            return CurrencyInformation.GetAllCurrCodes();
        }

        /// <summary>
        /// Returns an IList of strings representing all known currency names.
        /// </summary>
        /// <returns>An IList of strings where each item is a currency name.</returns>
        public static IList<string> GetAllCurrNames()
        {
            return CurrencyInformation.GetAllCurrNames();
        }

        /// <summary>
        /// Checks if a given currency name is a valid, known currency name.
        /// </summary>
        /// <param name="name">The currency name to check.</param>
        /// <returns>True if the currency name is a valid one, or false otherwise.</returns>
        public static bool ValidCurrencyName(string name)
        {
            return CurrencyInformation.ValidCurrencyName(name);
        }

        /// <summary>
        /// Checks if a given currency code is a valid, known currency code.
        /// </summary>
        /// <param name="code">The code to check.</param>
        /// <returns>True if the currency code is a valid one, or false otherwise.</returns>
        public static bool ValidCurrencyCode(string code)
        {
            return CurrencyInformation.ValidCurrencyCode(code);
        }

        /// <summary>
        /// Returns the number of known currency codes.
        /// </summary>
        /// <returns>The number of known currency codes.</returns>
        public static int TotalCurrencyCodes()
        {
            return CurrencyInformation.TotalCurrencyCodes();
        }

        /// <summary>
        /// Checks if a given currency string represents Local currency. This function is case-insensitive.
        /// </summary>
        /// <param name="currency">The currency string to check.</param>
        /// <returns>True if the currency string represents 'Local'; false otherwise.</returns>
        public static bool IsLocalCurrency(string currency)
        {
            // The contract forbids null, yet the check below would still treat null as Local if
            // contracts are not enforced at runtime.
            System.Diagnostics.Contracts.Contract.Requires(currency != null);

            // An empty string counts as Local as well, so an unset currency means local currency.
            // The check is ordinal and ignores case, so "LOCAL" and "local" both match.
            return string.IsNullOrEmpty(currency) || currency.Equals(CurrNameLocal, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Helper method for initializing the _currencyInformation Atlas.Lazy object.
        /// </summary>
        /// <returns>The CurrencyTextParser containing the currency code information.</returns>
        private static CurrencyTextParser Initialize()
        {
            CurrencyTextParser info = new CurrencyTextParser(currencySourceGetter);
            // Failing fast here means a half-read file never becomes the cached parser that later
            // lookups use.
            if (!info.ParseSuccessful)
            {
                throw new FormatException("Failed to parse the currency code information configuration file!");
            }

            return info;
        }

        /// <summary>
        /// Internal File-Scoped-Only class for managing the currency code information text file.
        /// </summary>
        private class CurrencyTextParser
        {
            /// <summary>
            /// True if the currency code information text file was parsed succesfully, false otherwise.
            /// </summary>
            public bool ParseSuccessful { get; private set; }

            private Dictionary<string, string> currencyCodes { get; set; }

            /// <summary>
            /// A null delegate reads the file from configuration; otherwise the text the delegate
            /// returns is parsed, and a null return ends up as a failed parse.
            /// </summary>
            internal CurrencyTextParser( GetCurrencyFile initFunction )
            {
                string text;
                if(initFunction == null)
                {
                    //To reduce the start up time of the application ,
                    // useing initfunction to express currency.xml is avaiable in the local file system
                    // If not , using the previous method to get it online.
                    text = InitializeFromOnline();
                }
                else
                {
                    text = initFunction( );
                }
                ParseSuccessful = ParseCurrencyText(text);
            }

            private string InitializeFromOnline( )
            {
                string currencyText = string.Empty;

                // The file is looked up by the fixed name currencyinfo.xml; when it is missing,
                // construction throws instead of returning an empty parser.
                if (!ConfigFileReader.TryReadFile(_currencyFileName, ref currencyText, null))
                {
                    throw new ArgumentException("Could not locate the currency code information configuration file!");
                }
                return currencyText;
            }

            private bool ParseCurrencyText(string currencyText)
            {
                Dictionary<string, string> codes = new Dictionary<string, string>();

                using (StringReader s = new StringReader(currencyText))
                {
                    string cName, cCode;

                    try
                    {
                        // Skips lines until one contains the opening CurrencyInfo tag. ReadLine
                        // returns null at end of input, and Contains on it throws, which is caught
                        // as a missing section.
                        do
                        {
                        } while (!s.ReadLine().Contains("<CurrencyInfo>"));
                    }
                    catch (NullReferenceException)
                    {
                        // Couldn't find the beginning of the CurrencyInfo section.
                        return false;
                    }

                    string line;
                    // Each currency must sit on one line with both its Name and Code elements,
                    // because parsing is line-based text matching rather than XML parsing.
                    while ((line = s.ReadLine()) != null)
                    {
                        // Only the start of the closing tag is matched, so anything after the tag
                        // name on that line is ignored.
                        if (line.Contains("</CurrencyInfo"))
                            break;

                        // Adding the tag length to IndexOf's result means a missing tag gives 5
                        // rather than -1, so the check below only catches a missing closing tag.
                        int startIndex = line.IndexOf("<Name>") + "<Name>".Length;
                        int endIndex = line.IndexOf("</Name>");
                        if (startIndex == -1 || endIndex == -1)
                        {
                            // Failed to parse the currency name for some reason.
                            return false;
                        }

                        cName = line.Substring(startIndex, endIndex - startIndex);

                        startIndex = line.IndexOf("<Code>") + "<Code>".Length;
                        endIndex = line.IndexOf("</Code");
                        if (startIndex == -1 || endIndex == -1)
                        {
                            // Failed to parse the currency code for some reason.
                            return false;
                        }

                        cCode = line.Substring(startIndex, endIndex - startIndex);

                        // Add throws ArgumentException on a repeated currency name, and that
                        // escapes the constructor rather than producing a false parse result.
                        codes.Add(cName, cCode);
                    }
                }

                // The map is assigned only after every line parses, so a failed parse leaves
                // currencyCodes null.
                currencyCodes = codes;
                return true;
            }

            /// <summary>
            /// Null and unknown names both give an empty string; the name lookup is case-sensitive.
            /// </summary>
            internal string GetCodeFromName(string name)
            {
                if (name == null)
                {
                    return string.Empty;
                }

                string returnValue;
                if (!currencyCodes.TryGetValue(name, out returnValue))
                {
                    returnValue = string.Empty;
                }
                return returnValue;
            }

            /// <summary>
            /// Linear scan over the values; if two names share a code, the first one the dictionary
            /// enumerates wins. The comparison is exact and case-sensitive.
            /// </summary>
            internal string GetNameFromCode(string code)
            {
                foreach (KeyValuePair<string, string> kvp in currencyCodes)
                {
                    if (kvp.Value == code)
                    {
                        return kvp.Key;
                    }
                }
                return string.Empty;
            }

            internal IList<string> GetAllCurrCodes()
            {
                return new List<string>(currencyCodes.Values);
            }

            internal IList<string> GetAllCurrNames()
            {
                return new List<string>(currencyCodes.Keys);
            }

            /// <summary>
            /// ContainsKey throws ArgumentNullException for a null name, unlike GetCodeFromName,
            /// which returns empty.
            /// </summary>
            internal bool ValidCurrencyName(string name)
            {
                return currencyCodes.ContainsKey(name);
            }

            internal bool ValidCurrencyCode(string code)
            {
                return currencyCodes.ContainsValue(code);
            }

            internal int TotalCurrencyCodes()
            {
                return currencyCodes.Count;
            }
        }
    }
}
