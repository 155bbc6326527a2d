namespace BelreVo.TaskPane.Lib
{
	public static class Usage
	{
		// mode descriptions
		public const string ModeDescriptionForEqualFds = "=FDS";
		public const string ModeDescriptionForDataDownloading = "DataDownloading";
		public const string ModeDescriptionForScreening = "Screening";

		// arg names
		public const string ArgNameForMode = "Mode";
		public const string ArgNameForFormula = "Formula";		

		public const string MessageNotConnected = "NoBelreVoConnection";

		/// <summary>
		/// Helper method that generates the message that will be logged using TPLogger in a usage action
		/// </summary>
		public static string GetNotConnectedMessage(string startupActionId)
		{
			return GetStartupMessage(startupActionId, MessageNotConnected);
		}

		/// <summary>
		/// Helper method that generates the startup message that will be logged using TP Logger
		/// Usage.*.Startup.*
		/// </summary>
		public static string GetStartupMessage(string startupActionId, string stateAtStartup)
		{
			string tabName;
			// Maps known startup actions to tab names; an unknown id is logged and used as-is,
			// e.g. ("X", "Ok") gives "X.Startup.Ok".
			switch (startupActionId)
			{
				case "ShowDetailTab":
					tabName = "Detail";
					break;
				case "ShowInsertTab":
					tabName = "Insert";
					break;
				case "ShowEditTab":
					tabName = "Edit";
					break;
				case "ShowPitchlyTab":
					tabName = "Pitchly";
					break;
				case "ShowCloudRefreshTab":
					tabName = "Cloud Refresh";
					break;
				case "ShowOiRemoteTab":
					tabName = "MercuryChat";
					break;
				default:
					TPLogger.Warn("Unrecognized startupActionId: " + startupActionId);
					tabName = startupActionId;
					break;
			}
			return tabName + ".Startup." + stateAtStartup;
		}
	}
}
