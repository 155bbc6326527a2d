namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	/// <summary>
	/// Collection of useful FQL formulas.
	/// </summary>
	public class FqlFormulas
	{
		/// <summary>
		/// FQL call. Sets the calendar that FQL uses where a calendar is needed and not specified.
		/// </summary>
		public static string SetCalendar(string calendar)
		{
			// A null calendar gives an empty argument, "PSETCAL();".
			return string.Format("PSETCAL({0});", calendar ?? string.Empty);
		}

		/// <summary>
		/// Fql function to refresh the FQL Database.  This command is needed due to some ordering changes
		/// that we made to database to get ATS mode to work linkage.
		/// </summary>
		public static readonly string PickUpDatabaseOrderChanges = "SFL2_RELOAD();";

	}
}
