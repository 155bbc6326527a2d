using BelreVo.Platform.Application.ICS.General;
using System;

namespace BelreVo.Platform.Application.ICS.Model {
	public static class DateParsingUtilities {
		public static ContextRelativeDate RebaseRelativeDateToNow( ContextRelativeDate date ) {
			if( date == null ) {
				throw new ArgumentNullException( "date" );
			}

			if( date.DateType == DateType.Absolute || date.DateType == DateType.Contextual ) {
				throw new ArgumentException( "The date passed in was absolute or contextual." );
			}

			ContextRelativeDate rebasedDate;
			// This can fail only when the type checks above would have failed too, so reaching
			// this throw is never expected.
			if( !TryRebaseRelativeDateToNow( date, out rebasedDate ) ) {
				throw new InvalidOperationException( string.Format( "Could not rebase date {0}", date.GetFqlCompliantString() ) );
			}

			return rebasedDate;
		}

		public static bool TryRebaseRelativeDateToNow( ContextRelativeDate date, out ContextRelativeDate rebasedDate ) {
			// Same rules as RebaseRelativeDateToNow, but it returns false instead of throwing.
			if( date == null || date.DateType == DateType.Absolute || date.DateType == DateType.Contextual ) {
				rebasedDate = null;
				return false;
			}

			var rebasedDateString = AdjustStringDate( date.GetFqlCompliantString() );
			rebasedDate = new ContextRelativeDate( rebasedDateString );
			return true;
		}

		/// <summary>
		/// Converts a 1D date to a NOW scaling date, or return the the same date if the date is not a 1D date
		/// </summary>
		/// <param name="date">Date to adjust</param>
		/// <returns></returns>
		private static String AdjustStringDate( String date ) {
			// If date is a Now date return the Now date
			if( date.StartsWith( "NOW" ) ) {
				return date;
			}

			// Find if the date is a 1d scale date. REGEX isn't used because of superfulous nature
			int daySymbolIndex = date.IndexOf( '-' );
			if( daySymbolIndex < 0 ) {
				return date;
			}

			// A string that starts with a dash has no anchor yet, so NOW is put in front of it,
			// for example "-1D" becomes "NOW-1D".
			if( daySymbolIndex == 0 ) {
				return "NOW" + date;
			}

			// A dash right after a slash gets the prefix "NOW-" in front of the whole string. Any
			// other position of the dash leaves the date unchanged.
			if( date[daySymbolIndex - 1] == '/' ) {
				return string.Format( "NOW-{0}", date );
			}

			return date;
		}
	}
}
