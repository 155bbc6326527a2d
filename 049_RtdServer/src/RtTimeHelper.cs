/*
 * Formats a timestamp's time of day as an hh:mm:ss string or an OLE Automation time number, in the
 * value's own offset, in Eastern time or in local time. It also parses a GMT offset given in
 * minutes.
 */
using System;

namespace RtdServer
{
	public static class RtTimeHelper
	{
		public static object Time(DateTimeOffset time)
		{
			return time.TimeOfDay.ToString(@"hh\:mm\:ss");
		}

		public static object TimeN(DateTimeOffset time)
		{
			// Uses the DateTime as seen in the value's own offset, not its UTC instant.
			return DateTimeHelper.ToOATime(time.DateTime);
		}

		public static object EasternTime(DateTimeOffset time)
		{
			return Time(DateTimeHelper.ConvertToEasternTime(time));
		}

		public static object EasternTimeN(DateTimeOffset time)
		{
			return TimeN(DateTimeHelper.ConvertToEasternTime(time));
		}

		public static object LocalTime(DateTimeOffset time)
		{
			return Time(DateTimeHelper.ConvertToLocalTime(time));
		}

		public static object LocalTimeN(DateTimeOffset time)
		{
			return TimeN(DateTimeHelper.ConvertToLocalTime(time));
		}

		public static bool TryParseGmtOffset(string input, out TimeSpan result)
		{
			// The parsed count becomes minutes unchanged, so "300" gives five hours; on failure
			// the result is a zero span and false is returned.
			if (DataFeed.Parser.TryParseInt(input, out int minutesBehindGmt))
			{
				result = new TimeSpan(0, minutesBehindGmt, 0);
				return true;
			}
			else
			{
				result = new TimeSpan();
			}

			return false;
		}
	}
}
