using System.Diagnostics;

namespace SDMUtilities.Utilities
{
	/// <summary>
	/// eventually we will need a dedicated settings page for all the debug settings.
	/// for now let's store all the debugging related settings here before we have one
	/// </summary>
	public class DebugSettings
	{
		/// <summary>
		/// These static fields are read from the registry once, when the class initialises; later
		/// registry changes need a restart.
		/// </summary>
		public static bool ShouldUseCustomHtmlSaveAs = GetBooleanRegValue("ShouldUseCustomHtmlSaveAs", false);
		public static bool ShouldEnableKeyboardDebugLogging = GetBooleanRegValue("ShouldEnableKeyboardDebugLogging", false);
		public static bool ShouldEnableFocusDebugging = GetBooleanRegValue("ShouldEnableFocusDebugging", false);
		public static bool ShouldEnableMouseDebugging = GetBooleanRegValue("ShouldEnableMouseDebugging", false);
		public static bool ShouldEnableUriDocumentTypeDebugging = GetBooleanRegValue("ShouldEnableUriDocumentTypeDebugging");
		public static bool ShouldEnableAddressBarDebugging = GetBooleanRegValue("ShouldEnableAddressBarDebugging", false);
		public static bool ShouldDisplayBelreVoDocumentUrl = GetBooleanRegValue("ShouldDisplayBelreVoDocumentUrl", false);

		/// <summary>
		/// This is simply a debugging feature for masking the selection rectangle of the highlighting layer or not.
		/// And should only affect the visual part of selection.
		/// </summary>
		public static bool ShowSelectionRectangle = GetBooleanRegValue("ShowSelectionRectangle", false);

		public static bool ShowPdfDiagnostics = GetBooleanRegValue("ShowPdfDiagnostics", false);
		
		/// <summary>
		/// Test launching Excel using managed code instead of unmanaged
		/// c++
		/// </summary>
		public static bool TestExcelLaunch = GetBooleanRegValue("TestExcelLaunch", false);

		public static bool SkipHttpCredentials = GetBooleanRegValue("SkipHttpCredentials", false);

		public static bool SkipProxyCredentials = GetBooleanRegValue("SkipProxyCredentials", false);

		/// <summary>
		/// Read from the online settings instead of the registry; it replaces the service-provided
		/// base when a relative document URL is rebuilt.
		/// </summary>
		public static string NewsUrlBaseOverride = GetStringOnlineValue("NewsUrlBaseOverride");

		/// <summary>
		/// Colour values live under their own subkey, separate from the main debug flags.
		/// </summary>
		private const string ColorRegKey = @"HKEY_CURRENT_USER\SOFTWARE\BelreVo\RalroMex\SourceDocumentManager/Colors";

		[DebuggerStepThrough]
		private static bool GetBooleanRegValue(string valueName, bool defaultValue = false) =>
			SettingsWrapper.Registry.GetBooleanValue(AppEnvironment.SdmRegistryKey, valueName, defaultValue);

		/// <summary>
		/// Unlike the fields above, this property reads the registry on every access.
		/// </summary>
		public static bool HighlightAllLines => GetBooleanRegValue("HighlightAllLines");

		private static string GetColorStringRegValue(string valueName) => SettingsWrapper.Registry.GetStringValue(ColorRegKey, valueName);

		[DebuggerStepThrough]
		private static bool GetBooleanOnlineValue(string valueName) => SettingsWrapper.Online.GetBooleanValue(AppEnvironment.SdmOnlineKey, valueName);

		[DebuggerStepThrough]
		private static string GetStringOnlineValue(string valueName) => SettingsWrapper.Online.GetStringValue(AppEnvironment.SdmOnlineKey, valueName);

		public static bool DisableHeadRequestsForBelreVoUrls => GetBooleanOnlineValue("DisableHeadRequestsForBelreVoUrls");

		public static int MaxAttemptsSetUpCookies
		{
			get
			{
				var value = GetStringOnlineValue("MaxAttemptsSetUpCookies");
				// A missing or non-numeric online value falls back to 3 attempts.
				return int.TryParse(value, out var result) ? result : 3;
			}
		}

		public static class Colors
		{
			public const string TransparencyRegSuffix = "Trans";
			public const string RGBRegSuffix = "RGB";

			/// <summary>
			/// Registry value names are the colour name plus a suffix, e.g. "Highlight" becomes
			/// "HighlightTrans".
			/// </summary>
			public static string GetTransparency(string colorName) => GetColorStringRegValue(colorName + TransparencyRegSuffix);

			public static string GetRGB(string colorName) => GetColorStringRegValue(colorName + RGBRegSuffix);
		}
	}
}
