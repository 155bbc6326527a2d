/*
 * Parses a comma-separated "key=value" option string into case-insensitive dictionaries and
 * exposes typed views of the option values. Instances come from one of two factories, which choose
 * a fallback getter. At table scope the fallback reads the user's Office formula settings for
 * Labels and Currency; at item scope it returns null for every key. Parsing rejects any text
 * containing "date=", then splits keys into core options (those CydaDexConstants.CoreOptionsKeys
 * recognizes) and additional options. Each property getter looks in the core dictionary first and
 * calls the fallback when the key is absent, so values are resolved on every read rather than
 * stored at construction.
 */
using BelreVo.Utilities.Office;
using OfficePreferences = BelreVo.Utilities.Office.OfficePreferences;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class CydaDexOptions
    {
        public enum OptionsReportFormat
        {
            Restated,
            NonRestated
        }

        public enum OptionsDateAlignment
        {
            FullyReported,
            Preliminary
        }

        /// <summary>
        /// Fallback for core keys missing from _coreOptions. Which static delegate it holds also
        /// marks the scope: DateAlignment and GetLabelsOption compare it by reference with
        /// ItemDefaultGetter.
        /// </summary>
        private Func<string, string> _defaultGetter { get; set; }
        
        private CydaDexOptions(string date, string keyValueOptions, Func<string, string> defaultGetter)
        {
            _defaultGetter = defaultGetter;
            Date = date;

            // A null option string leaves _coreOptions and AdditionalOptions null, so every core
            // value comes from the fallback and HasAdditionalOptions is false. An empty string is
            // rejected instead.
            if (keyValueOptions != null)
            {
                if (keyValueOptions.Length == 0)
                {
                    throw new InvalidOperationException("Key-value pair options cannot be an empty string");
                }

                var optionsAsKeyValuePairsDictionary = ParseKeyValuePairsIntoDictionary(keyValueOptions);
                CreateFromDictionary(optionsAsKeyValuePairsDictionary);
            }
        }

        public static CydaDexOptions CreateTableScopedOptions(string keyValueOptions)
        {
            // Table scope carries no date, so Date stays null.
            return new CydaDexOptions(null, keyValueOptions, TableDefaultGetter);
        }

        public static CydaDexOptions CreateItemScopedOptions(string date, string keyValueOptions)
        {
            return new CydaDexOptions(date, keyValueOptions, ItemDefaultGetter);
        }

        // Saving all settings as strings on sheet - value determined at refresh time
        public string Date { get; set; }
        public string Calendar => GetCoreOptionValue("Calendar");
        public string Currency => GetCoreOptionValue("Currency");
        public OptionsReportFormat? ReportFormat
        {
            get
            {
                var restatement = GetCoreOptionValue("ReportFormat");
                // Enum.Parse ignores case, so "restated" gives Restated; text that names no member
                // throws ArgumentException on every read.
                return restatement != null ? (OptionsReportFormat)Enum.Parse(typeof(OptionsReportFormat), restatement, true) : (OptionsReportFormat?)null;
            }
        }
        public OptionsDateAlignment? DateAlignment
        {
            get
            {
                // Reference comparison with the static delegate identifies an item-scoped
                // instance.
                if (_defaultGetter == ItemDefaultGetter)
                {
                    // Date alignment not allowed at item-level, default to null at item-level
                    return null;
                }
                var alignment = GetCoreOptionValue("DateAlignment");
                return alignment != null ? (OptionsDateAlignment)Enum.Parse(typeof(OptionsDateAlignment), alignment, true) : (OptionsDateAlignment?)null;
            }
        }
        public string GetLabelsOption()
        {
            if (_defaultGetter == ItemDefaultGetter)
            {
                throw new InvalidOperationException("LabelsOn not allowed at the item-level");
            }
            // The value is lower-cased before matching, so "ALL" and "all" mean the same in
            // AllLabelsOn and AnyLabelsOn.
            return GetCoreOptionValue("Labels").ToLower();
        }
        /// <summary>
        /// True only for values that turn on every label. "dataitems" and "companynames" turn on
        /// one kind, so they give false here but true in AnyLabelsOn; any unlisted text throws.
        /// </summary>
        public bool AllLabelsOn
        {
            get
            {
                switch (GetLabelsOption())
                {
                    case "all":
                    case "on":
                    case "yes":
                        return true;
                    case "no":
                    case "off":
                    case "dataitems":
                    case "companynames":
                    case "none":
                        return false;
                    default:
                        throw new InvalidOperationException("Provided 'Labels' Option Not Valid");
                }
            }
        }
        public bool AnyLabelsOn
        {
            get
            {
                switch (GetLabelsOption())
                {
                    case "all":
                    case "on":
                    case "yes":
                    case "dataitems":
                    case "companynames":
                        return true;
                    case "no":
                    case "off":
                    case "none":
                        return false;
                    default:
                        throw new InvalidOperationException("Provided 'Labels' Option Not Valid");
                }
            }
        }
        /// <summary>
        /// Non-core pairs as given, with case-insensitive keys. Null when no such pair was present
        /// or when the option string was null.
        /// </summary>
        public Dictionary<string, string> AdditionalOptions { get; private set; }
        public string Frequency => GetCoreOptionValue("Frequency");
        public string Period => GetCoreOptionValue("Period");

        public bool HasAdditionalOptions => AdditionalOptions != null;

        #region Private

        private Dictionary<string, string> _coreOptions { get; set; }

        private string GetCoreOptionValue(string key)
        {
            // Example: with options "Currency=USD", reading Calendar finds no entry and calls the
            // fallback, which gives null at item scope.
            return _coreOptions != null && _coreOptions.TryGetValue(key, out string val) ? val : _defaultGetter(key);
        }

        private void CreateFromDictionary(Dictionary<string, string> allOptions)
        {
            _coreOptions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            AdditionalOptions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var option in allOptions)
            {
                var dest = AdditionalOptions;
                // Any key that CoreOptionsKeys does not recognise becomes an additional option.
                // Keys are already unique ignoring case, because parsing rejects such duplicates,
                // so Add does not meet an existing key.
                if (CydaDexConstants.CoreOptionsKeys.IncludesKey(option.Key))
                {
                    // Only core options must have values; "Foo=" is kept as an additional option
                    // with an empty value.
                    if (option.Value.Length == 0)
                    {
                        throw new InvalidOperationException("Core option key-value pairs must have non-empty values");
                    }
                    dest = _coreOptions;
                }

                dest.Add(option.Key, option.Value);
            }

            // An empty additional dictionary is replaced by null so HasAdditionalOptions reports
            // false.
            if (AdditionalOptions.Count() == 0)
            {
                AdditionalOptions = null;
            }
        }

        private static Dictionary<string, string> ParseKeyValuePairsIntoDictionary(string expression)
        {
            // Example: "Currency=USD, Frequency = Q" splits into ["Currency","USD"] and ["
            // Frequency "," Q"], which trim to Currency→USD and Frequency→Q. In "a=b=c" only "b"
            // becomes the value, because only pair[1] is read.
            var splitExpression = expression.Split(',')
                                            .Select(keyValueExp => keyValueExp.Split('='));

            // The check runs on the raw text, ignoring case, before any pair is built.
            if (expression.IndexOf("date=", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                throw new NotSupportedException("Date option is not supported in key-value pairs");
            }

            try
            {
                // ToDictionary throws ArgumentException on a repeated key, compared ignoring case,
                // so "Currency=USD,currency=EUR" ends in the InvalidOperationException below.
                return splitExpression.ToDictionary(keyVal => GetTrimmedKeyFromPair(keyVal),
                                                    keyVal => GetTrimmedValueFromPair(keyVal),
                                                    StringComparer.OrdinalIgnoreCase);
            }
            catch (ArgumentException)
            {
                throw new InvalidOperationException("One or more items contain duplicate keys as an option. Please remove duplicates and try again.");
            }
        }

        private static string GetTrimmedKeyFromPair(string[] pair)
        {
            // A segment without '=', such as the empty segment after a trailing comma, fails here
            // because Split gives it a single element.
            if (pair.Length < 2 || pair[0].Length == 0)
            {
                throw new InvalidOperationException("Unexpected expression format during key-value string parsing");
            }
            return pair[0].Trim();
        }

        private static string GetTrimmedValueFromPair(string[] pair)
        {
            return pair[1].Trim();
        }

        /// <summary>
        /// Turns the Office label preference into the same text the Labels option accepts. Any
        /// value not listed falls through to "all".
        /// </summary>
        private static string LabelsUIEnumToString(OfficePreferences.LabelsTypeEnum e)
        {
            switch (e)
            {
                case OfficePreferences.LabelsTypeEnum.None:
                    return "none";
                case OfficePreferences.LabelsTypeEnum.CompanyNamesOnly:
                    return "companynames";
                case OfficePreferences.LabelsTypeEnum.DataItemsOnly:
                    return "dataitems";
                case OfficePreferences.LabelsTypeEnum.All:
                default:
                    return "all";
            }
        }

        /// <summary>
        /// Item scope has no fallback: a missing key reads as null.
        /// </summary>
        static Func<string, string> ItemDefaultGetter = (string key) => null;

        /// <summary>
        /// Only Labels and Currency fall back to the Office formula settings; other keys read as
        /// null. The settings are read at call time, so a changed preference shows on the next
        /// read.
        /// </summary>
        static Func<string, string> TableDefaultGetter = (string key) => 
        {
            switch (key)
            {
                case "Labels":
                    return CydaDexOptions.LabelsUIEnumToString(OfficePreferences.FdsFormulaSettings.ShowLabelOptions);
                case "Currency":
                    return OfficePreferences.FdsFormulaSettings.CurrencyCode;
                default:
                    return null;
            }
        };

        #endregion
    }
}
