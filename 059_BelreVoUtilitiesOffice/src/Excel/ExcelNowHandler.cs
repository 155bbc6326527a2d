using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.Excel
{
    public static class ExcelNowHandler
    {
        /// <summary>
        /// Group 1 is the five-digit whole part (day serial), group 2 the fraction including its
        /// dot (time of day).
        /// </summary>
        private const string FiveDigitFloat = "\\b([0-9]{5})(\\.[0-9]+)";

        public static readonly LazyRegistryBool NowHandlingEnabled = new LazyRegistryBool("Excel Link", "NowHandlingEnabled" , true);

        /// <summary>
        /// About 86 seconds, since one day is 1.0.
        /// </summary>
        private const double TimeTolerance = 0.001;

        private const string TruncationString = ".0";

        /// <summary>
        /// A day tolerance equal to this value accepts every date.
        /// </summary>
        public const int IgnoreDayTolerance = -1;
        private abstract class Matcher
        {
            public bool HasNowDerivedInputs;

            public abstract bool ConfirmMatch(Match match);

            [SuppressMessage("ReSharper", "PossibleNullReferenceException", Justification = "We know we have a regex match because it's called as a callback in the Regex.Replace function.")]
            public string ReplaceInput(Match match)
            {
                bool isMatch = ConfirmMatch(match);
                // Sticky across all matches in one replace, so one substituted number makes the
                // whole request count as now-derived.
                HasNowDerivedInputs |= isMatch;
                if (!isMatch)
                {
                    return match.Value;
                }
                // Drops the fraction: 45123.5417 becomes 45123.0.
                return match.Groups[1].Value + TruncationString;
            }
        }

        /// <summary>This matcher checks that number inputs have a decimal point within TimeTolerance of the current time.</summary>
        private class TimeValueMatcher : Matcher
        {
            private readonly bool _useTimeSnapshot;

            /// <summary>The last timestamp we determined was the current substituted time.</summary>
            public double? LastRecordedTimestamp { get; private set; }

            public TimeValueMatcher(bool useTimeSnapshot, double? lastRecordedTimestamp = null)
            {
                if (useTimeSnapshot)
                {
                    _useTimeSnapshot = true;
                    LastRecordedTimestamp = lastRecordedTimestamp;
                }
            }

            public override bool ConfirmMatch(Match match)
            {
                double parsedTime = double.Parse(match.Groups[2].Value, CultureInfo.InvariantCulture);
                if (_useTimeSnapshot)
                {
                    if (LastRecordedTimestamp != null)
                    {
                        // A fraction that matches the cached snapshot is accepted even after the
                        // clock has moved past the tolerance.
                        if (AlmostEquals((double) LastRecordedTimestamp, parsedTime))
                        {
                            return true;
                        }
                    }
                }
                double diff = CurrentTime - parsedTime;
                // The diff + 1 check covers a fraction from just before midnight read just after
                // it, e.g. 0.9995 at 0.0003 gives diff -0.9992.
                if (Math.Abs(diff) < TimeTolerance || Math.Abs(diff + 1) < TimeTolerance)
                {
                    if (_useTimeSnapshot)
                    {
                        // The latest accepted fraction replaces the snapshot, so a later call
                        // compares against it.
                        LastRecordedTimestamp = parsedTime;
                    }
                    return true;
                }
                return false;
            }
        }

        /// <summary>This matcher checks that floating point numbers are within a specified number of days of today. </summary>
        private class DateRangeMatcher : Matcher
        {
            private readonly int _dayTolerance;

            private const int DefaultDayTolerance = -1;

            internal DateRangeMatcher(int dayTolerance = DefaultDayTolerance)
            {
                _dayTolerance = dayTolerance;
            }

            public override bool ConfirmMatch(Match match)
            {
                if (_dayTolerance == IgnoreDayTolerance)
                {
                    return true;
                }
                int parsedTime = int.Parse(match.Groups[1].Value, CultureInfo.InvariantCulture);
                int today = (int)DateTime.Today.ToOADate();
                // With tolerance 2 and today 45000, serials 44998 through 45002 count.
                return Math.Abs(parsedTime - today) <= _dayTolerance;
            }
        }

        private class AlwaysMatch : Matcher
        {
            public override bool ConfirmMatch(Match match)
            {
                return true;
            }
        }

        /// <summary>
        /// Attempts to substitute the current time for dates provided in a request that are within a specified
        /// range of the current time. Substitution is based on the assumption that the end user is using a specific
        /// timestamp in order to preserve the integrity of spreadsheets, and that if several users are sharing a
        /// spreadsheet they agree on what the 'current' time means.
        /// </summary>
        public static bool ParseForTimeValue(string request, out string truncatedRequest)
        {
            return Parse(new TimeValueMatcher(false), request, out truncatedRequest);
        }

        /// <summary>
        /// Same as ParseForTimeValue, but caches timestamps that were substituted, so that future evaluation with the same
        /// timestamps (e.g. in a sheet) will use the same timestamp.
        /// </summary>
        public static bool ParseWithTimeSnapshot(string request, out string truncatedRequest, ref double? timeSnapshot)
        {
            var parser = new TimeValueMatcher(true, timeSnapshot);
            bool substituted = Parse(parser, request, out truncatedRequest);
            // The snapshot is written back even when nothing matched; it then keeps its incoming
            // value.
            timeSnapshot = parser.LastRecordedTimestamp;
            return substituted;
        }


        /// <summary>
        /// Determines whether a request contains dates that are within the specified day tolerance
        /// of the current date.
        /// </summary>
        public static bool ParseForDayValue(string request, int numberOfDaysFromToday)
        {
            return Parse(new DateRangeMatcher(numberOfDaysFromToday), request);
        }

        public static bool ParseForDayValue(string request)
        {
            return Parse(new AlwaysMatch(), request);
        }

        private static bool Parse(Matcher parser, string request, out string truncatedRequest)
        {
            // When disabled, the request is returned unchanged and nothing counts as substituted.
            if (!NowHandlingEnabled.Value)
            {
                truncatedRequest = request;
                return false;
            }
            truncatedRequest = Regex.Replace(request, FiveDigitFloat, parser.ReplaceInput);
            return parser.HasNowDerivedInputs;
        }

        private static bool Parse(Matcher parser, string request)
        {
            string ignored = "";
            return Parse(parser, request, out ignored);
        }

        private static bool AlmostEquals(double p, double val)
        {
            return Math.Abs(p - val) < 0.0000001;
        }

        private static double CurrentTime
        {
            get
            {
                var localTime = DateTime.Now;
                return localTime.TimeOfDay.TotalDays;
            }
        }


    }
}
