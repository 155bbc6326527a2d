/*
 * Converts a timestamp into the date forms a formula can request: a numeric date parsed from the
 * data feed's date string, a whole OLE Automation day number, a formatted string or the weekday
 * name. Each form can optionally be produced after converting to Eastern time.
 */
using System;
using System.Globalization;
using RtdServer.DataFeed;

namespace RtdServer
{
	public static class RtDateHelper
	{
		public static int Date(DateTimeOffset date)
		{
			return int.Parse(Parser.ToDataFeedString(date.Date), CultureInfo.InvariantCulture);
		}

		public static int DateJulian(DateTimeOffset date)
		{
			// date.Date is midnight in the value's own offset, so the OLE Automation date is
			// already a whole day count.
			return (int)date.Date.ToOADate();
		}

		public static int DateEastern(DateTimeOffset date)
		{
			return Date(DateTimeHelper.ConvertToEasternTime(date));
		}

		public static int DateEasternJulian(DateTimeOffset date)
		{
			return DateJulian(DateTimeHelper.ConvertToEasternTime(date));
		}

		public static int DaysToExpiration(DateTimeOffset date)
		{
			// Rounds partial days up: 1.2 days ahead gives 2, and 0.5 days past gives 0.
			return (int)Math.Ceiling((date - DateTimeOffset.Now).TotalDays);
		}

		/// <summary>
		/// Returns a string for DATE, DATEI and DAY, and an int for DATEN and DATEJ; any other
		/// value throws.
		/// </summary>
		public static object FormatDate(DateTimeOffset date, Constants.DateFormat dateFormat)
		{
			switch (dateFormat)
			{
				case Constants.DateFormat.DATE:
					return FormatDateAsString(date, "MM/dd/yyyy");
				case Constants.DateFormat.DATEN:
					return Date(date);
				case Constants.DateFormat.DATEI:
					return FormatDateAsString(date, "dd/MM/yyyy");
				case Constants.DateFormat.DATEJ:
					return DateJulian(date);
				case Constants.DateFormat.DAY:
					return date.DayOfWeek.ToString();
				default:
					throw new ArgumentOutOfRangeException(nameof(dateFormat), dateFormat, null);
			}
		}

		private static string FormatDateAsString(DateTimeOffset date, string format)
		{
			return date.Date.ToString(format, CultureInfo.InvariantCulture);
		}
	}
}
