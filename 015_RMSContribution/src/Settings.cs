/*
 * Static accessors for the product version string and for the log and cache folders, the folders
 * coming from a new FDSFileLocationsClass object on every read.
 */
using System;
using System.Reflection;
using BelreVo.Interop.FDSSettingsDLL;

namespace RMSContribution
{
	class Settings
	{
		public static string Version
		{
			get
			{
				string version;
				try
				{
					Assembly ass = Assembly.GetEntryAssembly();
					// GetEntryAssembly is null when no managed entry point started the process, so
					// the executing assembly is used; any failure shows the version as empty
					// parentheses.
					if (ass == null)
					{
						ass = Assembly.GetExecutingAssembly();
					}
					version = ass.GetName().Version.ToString();
				}
				catch (System.Exception e)
				{
					Logger.Error("Error getting assembly version.", e);
					version = "";
				}

				return "ContributionEditor v9.0 (" + version + ")";
			}
		}

		public static string LogsDir
		{
			get
			{
				FDSFileLocations locations = new FDSFileLocationsClass();

				return locations.getLogsDirectory();
			}
		}

		public static string CacheDir
		{
			get
			{
				FDSFileLocations locations = new FDSFileLocationsClass();

				return locations.getCacheDirectory();
			}
		}
	}
}
