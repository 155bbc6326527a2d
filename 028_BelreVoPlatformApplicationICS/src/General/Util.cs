/*
 * Static helpers shared across the charting code. They parse a number between a marker character
 * and an underscore, choose the displayed currency and merge setting dictionaries. They also build
 * and strip angle-bracket tags in label templates, round decimal strings, pick an end-of-day
 * frequency from a date span, deep-clone objects through binary serialization and compute progress
 * percentages. Most are independent. The links are that MakeTag and StripTags share the tag
 * characters, GetNumAfterChar wraps TryGetNumAfterChar, and the frequency helpers feed into one
 * another.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.Serialization.Formatters.Binary;
using System.Collections;
using System.IO;
using System.Diagnostics.Contracts;
using System.Diagnostics;

using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.General
{
    public static class Util
    {
        /// <summary>
        /// Shared by MakeTag and StripTags, so changing either character affects both building and
        /// stripping.
        /// </summary>
        public static readonly Char TagStartChar = '<';
        public static readonly Char TagEndChar = '>';
        private const Char _dash = '-';

        // 365 days in a year
        private const int DaysInAYear = 365;

        /// <summary>
        /// Calls to this method are kept only where the DEBUG symbol is defined. Elsewhere the call
        /// and the evaluation of its argument are dropped, so nothing is thrown.
        /// </summary>
        [Conditional("DEBUG")]
        public static void DebugThrow(Exception e)
        {
            throw e;
        }

        // if an int integer is present followed by a "_" then sets the parsed result to valFound
        // and returns true, else returns false without setting the value
        public static bool TryGetNumAfterChar(string toParse, char startingChar, ref int valFound)
        {
            // guard against null or empty
            if (String.IsNullOrEmpty(toParse))
            {
                return false;
            }

            // use short-circuit evaluation to check if there is a digit or the underscore following
            // eg: str="1000_U" is a valid candidate, "100MOOOO" is not valid

            int startIdx = toParse.IndexOf(startingChar) + 1; // go an extra character because of var start chars

            // Scanning starts just after the first startingChar. If that character is absent,
            // IndexOf gives -1 and scanning starts at index 0. Example: "X12_ab" with 'X' gives
            // startIdx 1 and two digits, with '_' at index 3, so valFound becomes 12.
            int subLen = 0;

            // Only consecutive digits count; a sign, space or letter ends the run.
            while (startIdx + subLen < toParse.Length && Char.IsDigit(toParse[startIdx + subLen]))
            {
                subLen++;
            }
            //Now we check if we are followed by an underscore. If not, this is invalid
            if (startIdx + subLen >= toParse.Length || toParse[startIdx + subLen] != '_')
                return false;


            int numFound = 0;
            // An empty digit run such as "X_", or a value above Int32.MaxValue, fails here, and
            // valFound keeps its previous value.
            if (!Int32.TryParse(toParse.Substring(startIdx, subLen), out numFound))
            {
                return false;
            }

            valFound = numFound;
            return true;
        }

        /// <summary>
        /// Same parse as TryGetNumAfterChar, but it throws FormatException instead of returning
        /// false.
        /// </summary>
        public static Int32 GetNumAfterChar(string toParse, char startingChar)
        {
            int valFound = 0;
            if (!TryGetNumAfterChar(toParse, startingChar, ref valFound))
            {
                throw new FormatException("Provided string was in the incorrect format");
            }

            return valFound;
        }
        /// <summary>
        /// Returns "GBX" only when pence is preferred, the currency equals the code for the local
        /// or British pound currency name, the ticker ends with "-LON" and the cache metadata has
        /// CaresAboutPence set. Otherwise currentCurrency is returned unchanged.
        /// </summary>
        public static string GetDisplayedCurrency(string ticker, string currentCurrency, BritishCurrencyUnit BritishCurrencyPreference, TickerMetadataCache cache)
        {
            // A null ticker becomes empty so EndsWith cannot throw.
            if (ticker == null) { ticker = String.Empty; }

            if (BritishCurrencyPreference == BritishCurrencyUnit.Pence)
            {
                if (currentCurrency == CurrencyTools.GetCodeFromName(CurrencyTools.CurrNameLocal) || currentCurrency == CurrencyTools.GetCodeFromName(CurrencyTools.CurrNameBritishPound))
                {
                    // Because && stops early, the cache is queried only for tickers that pass the
                    // suffix check.
                    if (ticker.EndsWith("-LON") && cache.GetMetadata(ticker).CaresAboutPence)
                    {
                        return "GBX";
                    }
                }
            }
            return currentCurrency;

        }

        /// <summary>
        /// Returns a new dictionary: a copy of appSettings in which each non-null override adds or
        /// replaces its key. Null override values keep the app value. Example: app {a:1, b:2} with
        /// overrides {b:3, c:null} gives {a:1, b:3}. A null appSettings makes the copy constructor
        /// throw ArgumentNullException.
        /// </summary>
        public static IDictionary<String, String> MergeSettings(IDictionary<String, String> appSettings, IDictionary<String, String> overrideSettings)
        {
            if (overrideSettings == null) { return new Dictionary<String, String>(appSettings); }

            IDictionary<String, String> mergedSettings = new Dictionary<String, String>(appSettings);

            foreach (KeyValuePair<String, String> overrideEntry in overrideSettings)
            {
                if (overrideEntry.Value != null)
                {
                    // For Atlas literally the only override settings are remote not local, and in that case we want ADR local overrides like silent to be overridden
                    mergedSettings[overrideEntry.Key] = overrideEntry.Value;
                }
            }

            return mergedSettings;
        }

        /// <summary>
        /// Example: "NAME" becomes "&lt;NAME&gt;".
        /// </summary>
        public static String MakeTag(this String str)
        {
            return TagStartChar.ToString() + str + TagEndChar.ToString();
        }

        // Takes a string and removes all the tags in it, returning it's simple text

        public static String StripTags(String str)
        {
            // Null or empty input is returned as is.
            if (String.IsNullOrEmpty(str))
            {
                return str;
            }
            StringBuilder builder = new StringBuilder();

            // A nesting count, so text inside nested tags is removed too, and characters are kept
            // only while the count is zero. Example: "<a>Hi <b>x</b>" gives "Hi x". A '>' with no
            // open tag drops the count below zero, and the text that follows is dropped until a
            // '<' brings it back to zero.
            int numOpenTags = 0;
            foreach (Char c in str)
            {
                if (c == TagStartChar)
                {
                    ++numOpenTags;
                }
                else if (c == TagEndChar)
                {
                    --numOpenTags;
                }
                else if (numOpenTags == 0)
                {
                    builder.Append(c);
                }
            }
            return builder.ToString().Trim();
        }

        //fp logic: <transname> [<name> -] in_label <relinfo> <units> <labels> <axisname>
        public static String GetLabelString(this String in_label, Boolean includeName)
        {

            // Example: "Price" with includeName true gives "<TRANSNAME> <NAME> - Price <RELINFO>
            // <UNITS> <LABELS> <AXISNAME>". With false, the "<NAME> - " part is left out.
            StringBuilder toRet = new StringBuilder();
            toRet.Append(MakeTag("TRANSNAME"));
            if (includeName)
            {
                toRet.Append(" ");
                toRet.Append(MakeTag("NAME"));
                toRet.Append(" ");
                toRet.Append(Util._dash);
                toRet.Append(" ");
            }
            toRet.Append(in_label);
            toRet.Append(" ");
            toRet.Append(MakeTag("RELINFO"));
            toRet.Append(" ");
            toRet.Append(MakeTag("UNITS"));
            toRet.Append(" ");
            toRet.Append(MakeTag("LABELS"));
            toRet.Append(" ");
            toRet.Append(MakeTag("AXISNAME"));
            return toRet.ToString();
        }

        public static String GetDescFromLabel(this String in_label)
        {
            // For the label above, StripTags leaves "- Price". The predicate given to Trim matches
            // that dash and any whitespace.
            return StripTags(in_label).Trim(c => c == '-' || Char.IsWhiteSpace(c));
        }

        // cp logic: returns str with rounding up/down applied at numDecs decimal places
        public static String FormatDecimals(this String str, int numDecs)
        {
            // Input without a '.' is returned unchanged.
            int dec_pos = str.IndexOf(".");
            if (dec_pos == -1)
            {
                return str;
            }

            // if numDecs >= count(str.right(i.e. after "."))) then no rounding up/down needed
            // and just return original str 
            // otherwise remove necessary right digits after the "."
            if (numDecs >= (str.Length - dec_pos - 1))
            {
                // Input with no more than numDecs fractional digits is also returned unchanged, so
                // no zeros are ever padded.
                return str;
            }

            String dec_str = str.Substring(dec_pos + 1);
            String int_str = str.Substring(0, dec_pos);

            // can't have a value like ".5" so return original
            if ((dec_str.Length == 0) || (int_str.Length == 0))
            {
                // A value with no integer part, such as ".5", is returned unchanged.
                return str;
            }

            // The digit at index numDecs decides rounding, half up. Example: "1.996" with 2 gives
            // [9,9,6]. Since 6 ≥ 5, the result keeps [9,9], the carry turns both to 0, and then
            // the integer 1 becomes 2, giving "2.00".
            List<int> dec_digs = StrToDigits(dec_str);
            bool round_up = dec_digs[numDecs] >= 5;
            dec_digs.RemoveRange(numDecs, dec_digs.Count - numDecs);

            for (int i = numDecs - 1; i >= 0 & round_up; i--)
            {
                if (dec_digs[i] == 9)
                {
                    dec_digs[i] = 0;
                }
                else
                {
                    dec_digs[i] += 1;
                    round_up = false;
                }
            }
            dec_str = DigitsToStr(dec_digs);

            if (round_up)
            {
                List<int> int_digs = StrToDigits(int_str);

                for (int i = int_digs.Count - 1; i >= 0 & round_up; i--)
                {
                    if (int_digs[i] == 9)
                    {
                        int_digs[i] = 0;
                    }
                    else
                    {
                        int_digs[i] += 1;
                        round_up = false;
                    }
                }

                if (round_up)   // if still need to round up, then insert a leading 1
                {
                    // Example: "9.95" with 1 carries through every integer digit, [9] becomes [0],
                    // and a leading 1 is added, giving "10.0".
                    int_digs.Insert(0, 1);
                }
                int_str = DigitsToStr(int_digs);
            }
            return (new StringBuilder(int_str)).Append(".").Append(dec_str).ToString();
        }
        static String DigitsToStr(List<int> digits)
        {
            return String.Join(String.Empty, digits.Select(d => d.ToString()).ToArray());
        }

        static List<int> StrToDigits(String str)
        {
            // Each character becomes its offset from '0', so only digit characters give 0 to 9.
            return str.Select(c => c - '0').ToList();
        }

        /// <summary>
        /// Any exception from parsing or computing is swallowed. The method then sets frequency to
        /// Blank and returns false.
        /// </summary>
        public static bool TryComputeFrequencyFromDates(string startDate, string endDate, out FrequencySetting frequency)
        {
            try
            {
                frequency = ComputeEndOfDayAutoFrequencyFromDates(startDate, endDate);
                return true;
            }
            catch (Exception)
            {
                frequency = FrequencySetting.Blank;
                return false;
            }
        }

        public static FrequencySetting ComputeEndOfDayAutoFrequencyFromSpan(TimeSpan span)
        {
            // Purposefully flooring result yearsDiff
            int yearsDiff = span.Days / DaysInAYear; // ignore leap years
            // Years are the span's days divided by 365, floored. Up to 1459 days (3 years) gives
            // Daily, up to 3649 days (9 years) gives WeekToDate, and anything longer gives
            // MonthToDate. Example: 1500 days is 4 years, so WeekToDate.
            if (yearsDiff <= 3)
            {
                return FrequencySetting.Daily;
            }
            else if (yearsDiff <= 9)
            {
                return FrequencySetting.WeekToDate;
            }

            return FrequencySetting.MonthToDate;
        }

        // generate suitable default frequency setting depending on start and end dates passed in
        public static FrequencySetting ComputeEndOfDayAutoFrequencyFromDates(string startDate, string endDate)
        {
            ICS_Date start = new ICS_Date(startDate, /* formatting */ "yyyyMMdd");
            ICS_Date end = new ICS_Date(endDate, /* formatting */ "yyyyMMdd");
            // Both dates use the "yyyyMMdd" pattern, such as "20200131". The year difference is
            // multiplied back into days so the span rule can divide by 365 again.
            return ComputeEndOfDayAutoFrequencyFromSpan(TimeSpan.FromDays(end.yearDiff(start) * DaysInAYear));
        }

        public static List<String> FormatMenuArgs(String menuXML)
        {
            // Always two entries in fixed order: "Menu", then the XML.
            List<String> menuArgs = new List<String>(2);
            menuArgs.Add("Menu");
            menuArgs.Add(menuXML);

            return menuArgs;
        }

        /// <summary>
        /// The check uses the static type T and runs before the null check, so a null of a
        /// non-serializable T still throws. The copy is a BinaryFormatter round trip through a
        /// MemoryStream.
        /// </summary>
        public static T DeepClone<T>(this T obj)
        {
            if (!typeof(T).IsSerializable)
            {
                throw new ArgumentException("The type must be serializable.", "source");
            }

            if (Object.ReferenceEquals(obj, null))
            {
                return default(T);
            }

            using (MemoryStream ms = new MemoryStream())
            {
                BinaryFormatter formatter = new BinaryFormatter();
                formatter.Serialize(ms, obj);
                // The stream is rewound so Deserialize reads from the start of what was just
                // written.
                ms.Position = 0;

                return (T)formatter.Deserialize(ms);
            }
        }

        public static int CalculateProgressPercentage(int currentCount, int totalCount)
        {
            if (currentCount < 0) { throw new ArgumentOutOfRangeException("currentCount"); }
            if (totalCount < 1) { throw new ArgumentOutOfRangeException("totalCount"); }

            // Uses float division, then truncates. Example: 3 of 8 gives 37.5, which becomes 37. A
            // count above the total is capped at 100.
            return Math.Min(
                (int)((float)currentCount / (float)totalCount * 100f),
                100);
        }


    } // static class Util
}
