using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General
{
	/// <summary>
	///  This is merely a useful tool for getting the value of an environment variable
	///  Normally it will just be unset, but you can set the environment variable for the user
	///  and have the value propagate to the files that access this flag.
	///  
	///  This is reasonable for debugging / testing purposes. However, care must be taken in production
	///  code. Any System environment variable changes will probably require a reboot to take effect,
	///  and normally users wouldn't understand that.
	/// </summary>
	public class EnvironmentFlag
	{
		private static readonly EnvironmentFlag _chartTypeEditingModeEnabled = new EnvironmentFlag("ICS_CHART_TYPE_EDITING_MODE");
		/// <summary>
		/// Reads the backing flags directly rather than AreDeveloperToolsEnabled, which itself
		/// reads this property and would recurse endlessly.
		/// </summary>
		public static bool ChartTypeEditingModeEnabled => _chartTypeEditingModeEnabled.Value || _areDeveloperToolsEnabled.Value;
		private static readonly EnvironmentFlag _isDumpTemplateEnabled = new EnvironmentFlag("ICS_DUMP_TEMPLATE");
		private static bool IsDumpTemplateEnabled => _isDumpTemplateEnabled.Value;
		private static readonly EnvironmentFlag _areDeveloperToolsEnabled = new EnvironmentFlag("ICS_ENABLE_DEV_TOOLS");
		/// <summary>
		/// Turning on any single debugging flag also counts as enabling developer tools.
		/// </summary>
		public static bool AreDeveloperToolsEnabled => _areDeveloperToolsEnabled.Value || IsDumpTemplateEnabled || ChartTypeEditingModeEnabled || FdsChartDebuggingEnabled || UseMockRTSource;
		private static readonly EnvironmentFlag _tranformAllData = new EnvironmentFlag("ICS_ENABLE_OHLC_TRANSFORMATIONS");
		public static bool TranformAllData => _tranformAllData.Value;
		private static readonly EnvironmentFlag _preferEmbeddedConfigFiles = new EnvironmentFlag("ICS_PREFER_EMBEDDED");
		/// <summary>
		/// Enabling intraday forces embedded config files on as well.
		/// </summary>
		public static bool PreferEmbeddedConfigFiles => _preferEmbeddedConfigFiles.Value || EnableIntraday;
		private static readonly EnvironmentFlag _useMockRTSource = new EnvironmentFlag("ICS_USE_MOCK_RT");
		public static bool UseMockRTSource => _useMockRTSource.Value;
		private static readonly EnvironmentFlag _fdsChartDebuggingEnabled = new EnvironmentFlag("ICS_ENABLE_FDSCHART_DEBUGGING");
		public static bool FdsChartDebuggingEnabled => _fdsChartDebuggingEnabled.Value;
		private static readonly EnvironmentFlag _enableIntraday = new EnvironmentFlag("ICS_ENABLE_INTRADAY");
		public static bool EnableIntraday => _enableIntraday.Value;
		private static readonly EnvironmentFlag _usePcSideFormulaMetadataFetcher = new EnvironmentFlag("ICS_PCSIDE_FORMULA_METADATA");
		public static bool UsePcSideFormulaMetadataFetcher => _usePcSideFormulaMetadataFetcher.Value;

		private readonly string _environmentVariableName;
		private bool? _value;

		public bool Value
		{
			get
			{
				// Read once and cached for the life of the process; changing the variable later
				// has no effect until restart.
				if (!_value.HasValue)
				{
					// Only the exact string "1" enables the flag; unset, empty, "true" or "0" all
					// read as false.
					_value = (Environment.GetEnvironmentVariable(_environmentVariableName, EnvironmentVariableTarget.User) == "1");
				}
				return _value.GetValueOrDefault(false);
			}
		}

		/// <summary>
		/// Overrides the cached value, so the environment variable is never read afterwards.
		/// </summary>
		public void SetFlagForUnitTest(bool val)
		{
			_value = val;
		}

		public EnvironmentFlag(string environmentVariableName)
		{
			Contract.Requires(null != environmentVariableName);
			_environmentVariableName = environmentVariableName;
		}
	}
}
