/*
 * Parses iCalendar text into calendars of appointments. Read unfolds continuation lines and hands
 * each logical line to ParseLine, which splits it with ParseLineAsFeedEntry and steps a
 * three-state machine. Lines inside an event wait in _pendingFeedEntries until END:VEVENT, when
 * ProcessPendingEventEntries builds an AppointmentData from them. Appointments wait in
 * _pendingAppointmentEntries until END:VCALENDAR adds a CalendarData to Results. Read clears all
 * of this first, so each call reports only its own stream.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Sync
{
    public class FeedParser
    {
        /// <summary>
        /// True once Read has run and the stream ended outside any open block. A feed cut off
        /// inside VCALENDAR or VEVENT leaves it false, while a feed with no calendar at all leaves
        /// it true with empty Results.
        /// </summary>
        public bool IsParsingComplete { get { return _parsingState == ParsingState.AtTopLevel && _parseStartTime.HasValue; } }

        /// <summary>
        /// Returns the live internal list, not a copy, so the next Read clears it.
        /// </summary>
        public IList<ICalendarData> Results { get { return _calendarEntries; } }

        public FeedParser()
        {
            _regexFeedLine = new Regex(RegexFeedLineDef);
            _regexDuration = new Regex(RegexDurationDef);
            _regexDateTime = new Regex(RegexDateTimeDef);
            _regexStringSpecialChars = new Regex(RegexStringSpecialCharsDef);

            // Field actions are keyed case-sensitively by exact name, and any other field is
            // ignored. UID is kept raw, the text fields are unescaped and CATEGORIES becomes a
            // list.
            _appointmentFieldParseActions = new Dictionary<string, Action<AppointmentData, FeedEntry>>
            {
                { "UID", (AppointmentData appEntry, FeedEntry entry) => appEntry.UniqueId = entry.Value },
                { "SUMMARY", (AppointmentData appEntry, FeedEntry entry) => appEntry.Summary = ParseString(entry.Value) },
                { "DESCRIPTION", (AppointmentData appEntry, FeedEntry entry) => appEntry.Description = ParseString(entry.Value) },
                { "LOCATION", (AppointmentData appEntry, FeedEntry entry) => appEntry.Location = ParseString(entry.Value) },
                { "DTSTART", (AppointmentData appEntry, FeedEntry entry) => appEntry.StartTime = ParseDateTime(entry.Value) },
                { "DURATION", (AppointmentData appEntry, FeedEntry entry) => appEntry.Duration = ParseDuration(entry.Value) },
                { "CATEGORIES", (AppointmentData appEntry, FeedEntry entry) => appEntry.Categories = ParseStringList(entry.Value) },
            };

            _calendarEntries = new List<ICalendarData>();
            _pendingAppointmentEntries = new List<IAppointmentData>();
            _pendingFeedEntries = new List<FeedEntry>();
        }

        /// <summary>
        /// Unfolds lines: a line starting with whitespace loses that character and extends the
        /// previous one, so 'SUMMARY:Lo' followed by ' ng' gives 'SUMMARY:Long'. A logical line is
        /// parsed only once the next unindented line or the end of the stream shows it is complete.
        /// The reader is not closed here.
        /// </summary>
        public void Read(StreamReader reader)
        {
            _calendarEntries.Clear();
            _pendingAppointmentEntries.Clear();
            _pendingFeedEntries.Clear();
            _parsingState = ParsingState.AtTopLevel;
            // Taken before any event is parsed, because ProcessPendingEventEntries compares each
            // start time with it.
            _parseStartTime = DateTime.UtcNow;

            var feedContent = new StringBuilder();
            var atEnd = false;
            do
            {
                var foundNextLine = false;
                var line = reader.ReadLine();
                if (line != null)
                {
                    foundNextLine = IsContinuationLine(line);
                }
                if (foundNextLine)
                {
                    feedContent.Append(line.Substring(1));
                }
                else
                {
                    // Parses the previous logical line. On the first pass the buffer is empty, and
                    // an empty string matches no feed line, so nothing happens.
                    ParseLine(feedContent.ToString());
                    if (line != null)
                    {
                        feedContent.Clear();
                        feedContent.Append(line);
                    }
                    else
                    {
                        // The final buffered line was parsed just above, so stopping here loses
                        // nothing.
                        atEnd = true;
                    }
                }
            }
            while (atEnd == false);
        }

        private enum ParsingState { AtTopLevel, AtCalendarLevel, InEvent }
        private ParsingState _parsingState;
        /// <summary>
        /// Null until the first Read. This keeps IsParsingComplete false on a new parser, even
        /// though the state already starts at AtTopLevel.
        /// </summary>
        private DateTime? _parseStartTime;

        /// <summary>
        /// BEGIN and END lines raise and lower a depth count, and only fields at depth zero are
        /// applied. A field repeated at depth zero keeps its last value, and fields without an
        /// action are skipped.
        /// </summary>
        IAppointmentData ProcessPendingEventEntries()
        {
            var result = new AppointmentData();
            var nestedDepth = 0;

            foreach (var entry in _pendingFeedEntries)
            {
                if (entry.FieldName.Equals(FieldBegin, StringComparison.Ordinal)) { nestedDepth++; continue; }
                if (entry.FieldName.Equals(FieldEnd, StringComparison.Ordinal)) { nestedDepth--; continue; }
                if (nestedDepth > 0) { continue; }
                Action<AppointmentData, FeedEntry> applyField;
                if (_appointmentFieldParseActions.TryGetValue(entry.FieldName, out applyField))
                {
                    applyField(result, entry);
                }
            }

            // The lifted comparison is false when StartTime is null, so an event without a
            // parsable start gets no reminder. DateTime comparison ignores Kind; both sides stem
            // from UTC times, so an event starting after Read began gets a reminder.
            result.SetReminder = (result.StartTime > _parseStartTime);

            return result;
        }

        /// <summary>
        /// Requiring a length of at least 1 keeps empty lines from counting as continuations and
        /// makes line[0] valid.
        /// </summary>
        static bool IsContinuationLine(string line)
        {
            return line.Length >= MinimumLineLength && Char.IsWhiteSpace(line[0]);
        }

        /// <summary>
        /// For 'PT1H30M' the days and seconds groups are empty, so TryParse leaves them at 0 and
        /// the result is 1 hour 30 minutes. A bare 'P' yields zero, and a token with no 'P' yields
        /// null.
        /// </summary>
        TimeSpan? ParseDuration(string token)
        {
            var matches = _regexDuration.Matches(token);
            if (matches.Count > 0)
            {
                var groups = matches[0].Groups;
                if (groups.Count >= GroupsMinCountForDurations)
                {
                    int daysTime; int.TryParse(groups[GroupDaysPart].Value, out daysTime);
                    int hoursTime; int.TryParse(groups[GroupHoursPart].Value, out hoursTime);
                    int minutesTime; int.TryParse(groups[GroupMinutesPart].Value, out minutesTime);
                    int secondsTime; int.TryParse(groups[GroupSecondsPart].Value, out secondsTime);
                    return new TimeSpan(daysTime, hoursTime, minutesTime, secondsTime);
                }
            }
            return null;
        }

        /// <summary>
        /// Accepts only the UTC form: eight date digits, 'T', six time digits and 'Z'. A date-only
        /// value, or one without the trailing Z, gives null. Digits that form no real date, such as
        /// month 13, make the DateTime constructor throw.
        /// </summary>
        DateTime? ParseDateTime(string token)
        {
            var matches = _regexDateTime.Matches(token);
            if (matches.Count > 0)
            {
                var groups = matches[0].Groups;
                if (groups.Count >= GroupsMinCountForDateTime)
                {
                    int dateYear; int.TryParse(groups[GroupDateYear].Value, out dateYear);
                    int dateMonth; int.TryParse(groups[GroupDateMonth].Value, out dateMonth);
                    int dateDay; int.TryParse(groups[GroupDateDay].Value, out dateDay);
                    int timeHour; int.TryParse(groups[GroupTimeHour].Value, out timeHour);
                    int timeMinute; int.TryParse(groups[GroupTimeMinute].Value, out timeMinute);
                    int timeSecond; int.TryParse(groups[GroupTimeSecond].Value, out timeSecond);
                    return new DateTime(dateYear, dateMonth, dateDay, timeHour, timeMinute, timeSecond);
                }
            }
            return null;
        }

        /// <summary>
        /// Backslash-backslash and backslash-comma become the bare character, and backslash-n
        /// becomes CR LF. For x\ny the match at index 1 copies 'x', appends CR LF and moves pos to
        /// 3, and then the tail 'y' follows. Bare commas also match, but their group 1 is empty, so
        /// they are skipped and copied with the next span.
        /// </summary>
        string ParseString(string input)
        {
            var matches = _regexStringSpecialChars.Matches(input);
            if (matches.Count >= 1)
            {
                var result = new StringBuilder();
                var pos = 0;
                foreach (var match in matches)
                {
                    var group = ((Match)match).Groups[GroupStringEscapedchars];
                    if (group.Length >= GroupsMinCountForStrings)
                    {
                        result.Append(input.Substring(pos, group.Index - pos));
                        switch (group.Value[1])
                        {
                            case StringCharBackSlash: result.Append(StringCharBackSlash); break;
                            case StringCharComma: result.Append(StringCharComma); break;
                            case StringCharLowercaseN: result.Append(StringStringCrLf); break;
                        }
                        pos = group.Index + StringEscapedCharsSearchTokenLength;
                    }
                }
                if (pos < input.Length)
                {
                    result.Append(input.Substring(pos));
                }
                return result.ToString();
            }
            return input;
        }

        /// <summary>
        /// Splits at bare commas while unescaping each part, turning backslash-n into a lone LF.
        /// For a\,b,c the escape at index 1 gives 'a,' and pos 3, the comma at 4 closes 'a,b', and
        /// the tail gives 'c'. Empty parts are dropped, so 'a,,b' gives two items. Input with no
        /// match, even an empty string, comes back as a single item.
        /// </summary>
        IList<string> ParseStringList(string input)
        {
            var result = new List<string>();
            var matches = _regexStringSpecialChars.Matches(input);
            if (matches.Count < 1)
            {
                result.Add(input);
                return result;
            }

            var current = new StringBuilder();
            var pos = 0;
            foreach (Match match in matches)
            {
                var groups = match.Groups;
                var ltGroup = groups[GroupStringLineTerminators];
                if (ltGroup.Length > 0)
                {
                    current.Append(input.Substring(pos, ltGroup.Index - pos));
                    switch (ltGroup.Value[1])
                    {
                        case StringCharBackSlash: current.Append(StringCharBackSlash); break;
                        case StringCharComma: current.Append(StringCharComma); break;
                        case StringCharLowercaseN: current.Append(StringLineFeedLf); break;
                    }
                    pos = ltGroup.Index + StringEscapedCharsSearchTokenLength;
                }
                else
                {
                    var cmGroup = groups[GroupStringListCommas];
                    if (cmGroup.Length > 0)
                    {
                        var groupIndex = cmGroup.Index;
                        if (pos < groupIndex)
                        {
                            current.Append(input.Substring(pos, groupIndex - pos));
                        }
                        if (current.Length > 0)
                        {
                            result.Add(current.ToString());
                        }
                        pos = groupIndex + StringListCommaSearchTokenLength;
                        current.Clear();
                    }
                }
            }

            if (pos < input.Length)
            {
                current.Append(input.Substring(pos));
            }

            if (current.Length > 0)
            {
                result.Add(current.ToString());
            }

            return result;
        }

        /// <summary>
        /// The pattern has four groups plus the whole match, so the attribute branch always runs
        /// and adds one pair from groups 2 and 3. For SUMMARY;LANGUAGE=EN:Team call that pair is
        /// LANGUAGE=EN, and the value is 'Team call'. With several parameters only the last capture
        /// remains, and with none the pair is two empty strings. Returns null when no uppercase
        /// name followed by a colon is found.
        /// </summary>
        FeedEntry ParseLineAsFeedEntry(string line)
        {
            var matches = _regexFeedLine.Matches(line);
            if (matches.Count > 0)
            {
                var groups = matches[0].Groups;
                var groupsCount = groups.Count;
                if (groupsCount >= GroupsMinCountForFeedLines)
                {
                    var feedFieldName = groups[GroupFeedFieldName].Value;
                    var feedValue = groups[groupsCount - 1].Value;
                    IDictionary<string, string> feedAttributes = null;
                    if (groupsCount > GroupsMinCountForFeedLines)
                    {
                        // Leaves the value group out of the attribute pairs.
                        groupsCount--;
                        feedAttributes = new Dictionary<string, string>();
                        for (var grp = GroupFeedAttributes;
                            grp < groupsCount;
                            )
                        {
                            // Reads the name and then the value, advancing grp by two; C#
                            // evaluates arguments left to right.
                            feedAttributes.Add(groups[grp++].Value, groups[grp++].Value);
                        }
                    }
                    return new FeedEntry { FieldName = feedFieldName, Attributes = feedAttributes, Value = feedValue };
                }
            }
            return null;
        }

        void ParseLine(string line)
        {
            var feedEntry = ParseLineAsFeedEntry(line);
            if (feedEntry != null)
            {
                // Top level → BEGIN:VCALENDAR → calendar level → BEGIN:VEVENT → in event, and the
                // END lines step back out. Lines that do not fit the current state are ignored.
                // Nested blocks inside an event, such as VALARM, are collected with the event's
                // lines, but their fields are not applied to the event.
                switch (_parsingState)
                {
                    default:
                        break;
                    case ParsingState.AtTopLevel:
                        {
                            if (feedEntry.FieldName.Equals(FieldBegin, StringComparison.Ordinal) &&
                                feedEntry.Value.Equals(EntryCalendar, StringComparison.Ordinal))
                            {
                                _parsingState = ParsingState.AtCalendarLevel;
                            }
                        }
                        break;
                    case ParsingState.AtCalendarLevel:
                        {
                            if (feedEntry.FieldName.Equals(FieldEnd, StringComparison.Ordinal))
                            {
                                if (feedEntry.Value.Equals(EntryCalendar, StringComparison.Ordinal))
                                {
                                    // Copies the pending list so that clearing it below leaves the
                                    // stored calendar intact. A calendar without events still
                                    // yields an empty list.
                                    var calendarData = new CalendarData { Appointments = new List<IAppointmentData>(_pendingAppointmentEntries) };
                                    _calendarEntries.Add(calendarData);
                                    _pendingAppointmentEntries.Clear();
                                    _parsingState = ParsingState.AtTopLevel;
                                }
                            }
                            else if (feedEntry.FieldName.Equals(FieldBegin, StringComparison.Ordinal) &&
                                feedEntry.Value.Equals(EntryEvent, StringComparison.Ordinal))
                            {
                                _parsingState = ParsingState.InEvent;
                            }
                        }
                        break;

                    case ParsingState.InEvent:
                        {
                            if (feedEntry.FieldName.Equals(FieldEnd, StringComparison.Ordinal) &&
                                feedEntry.Value.Equals(EntryEvent, StringComparison.Ordinal))
                            {
                                var appData = ProcessPendingEventEntries();
                                if (appData != null)
                                {
                                    _pendingAppointmentEntries.Add(appData);
                                }

                                // Cleared only after ProcessPendingEventEntries has read the
                                // buffer.
                                _pendingFeedEntries.Clear();
                                _parsingState = ParsingState.AtCalendarLevel;
                            }
                            else
                            {
                                // Nested BEGIN and END lines are buffered too, because
                                // ProcessPendingEventEntries needs them for its depth count.
                                _pendingFeedEntries.Add(feedEntry);
                            }
                        }
                        break;
                }
            }
        }

        private const string FieldBegin = "BEGIN";
        private const string FieldEnd = "END";

        private const string EntryCalendar = "VCALENDAR";
        private const string EntryEvent = "VEVENT";

        private const int MinimumLineLength = 1;

        /// <summary>
        /// Group counts include group 0, the whole match; duration group 1 is the sign.
        /// </summary>
        private const int GroupsMinCountForDurations = 6;
        private const int GroupDaysPart = 2;
        private const int GroupHoursPart = 3;
        private const int GroupMinutesPart = 4;
        private const int GroupSecondsPart = 5;

        private const int GroupsMinCountForDateTime = 7;
        private const int GroupDateYear = 1;
        private const int GroupDateMonth = 2;
        private const int GroupDateDay = 3;
        private const int GroupTimeHour = 4;
        private const int GroupTimeMinute = 5;
        private const int GroupTimeSecond = 6;

        /// <summary>
        /// These are indexes into RegexStringSpecialCharsDef: an escape match spans two characters,
        /// and a bare comma spans one.
        /// </summary>
        private const int GroupStringEscapedchars = 1;
        private const int GroupsMinCountForStrings = 1;
        private const int GroupStringLineTerminators = 1;
        private const int GroupStringListCommas = 2;
        private const int StringEscapedCharsSearchTokenLength = 2;
        private const int StringListCommaSearchTokenLength = 1;
        private const char StringCharBackSlash = '\\';
        private const char StringCharComma = ',';
        private const char StringCharLowercaseN = 'n';
        private const char StringLineFeedLf = '\n';
        private const string StringStringCrLf = "\r\n";

        private const int GroupsMinCountForFeedLines = 3;
        private const int GroupFeedFieldName = 1;
        private const int GroupFeedAttributes = 2;

        /// <summary>
        /// The two pending lists hold the open calendar's appointments and the open event's lines.
        /// Both are empty whenever the parser is back at top level.
        /// </summary>
        private readonly IList<ICalendarData> _calendarEntries;
        private readonly IList<IAppointmentData> _pendingAppointmentEntries;
        private readonly IList<FeedEntry> _pendingFeedEntries;

        private const string RegexFeedLineDef = @"(?:([A-Z-]+)(?:;([A-Z]+)=(.*?))*:(.*))";
        private const string RegexDurationDef = @"([+-])?P(?:([0-9]+)D)?(?:T(?:([0-9]+)H)?(?:([0-9]+)M)?(?:([0-9]+)S)?)?";
        private const string RegexDateTimeDef = @"([0-9]{4})([0-9]{2})([0-9]{2})T([0-9]{2})([0-9]{2})([0-9]{2})Z";
        /// <summary>
        /// Group 1 is a backslash escape and group 2 a bare comma; ParseString and ParseStringList
        /// share this pattern.
        /// </summary>
        private const string RegexStringSpecialCharsDef = @"(?:(\\[\\,n])|([,]))";

        private readonly Regex _regexFeedLine;
        private readonly Regex _regexDuration;
        private readonly Regex _regexDateTime;
        private readonly Regex _regexStringSpecialChars;
        private readonly IDictionary<string, Action<AppointmentData, FeedEntry>> _appointmentFieldParseActions;
    }
}
