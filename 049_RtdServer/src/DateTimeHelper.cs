/*
 * Extension helpers that convert times for spreadsheet cells and between time zones; the Eastern
 * zone is looked up once, on first use.
 */
namespace RtdServer
{
	using System;

	internal static class DateTimeHelper
	{
		/// <summary>
		/// Keeps only the time of day, so the result is a day fraction: 12:00 gives 0.5 and
		/// midnight gives 0.
		/// </summary>
		public static double ToOATime(this DateTime time)
		{
			DateTime zero = new DateTime();

			zero += time.TimeOfDay;

			return zero.ToOADate();
		}

		public static DateTimeOffset ConvertToEasternTime(this DateTimeOffset datetime)
		{
			return TimeZoneInfo.ConvertTime(datetime, Est.Value);
		}

		public static DateTimeOffset ConvertToLocalTime(this DateTimeOffset datetime)
		{
			return TimeZoneInfo.ConvertTime(datetime, TimeZoneInfo.Local);
		}

		private static readonly Lazy<TimeZoneInfo> Est =
			new Lazy<TimeZoneInfo>(() => TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"));
	}
}
