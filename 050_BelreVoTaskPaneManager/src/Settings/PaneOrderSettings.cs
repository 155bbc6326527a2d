using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.TaskPane.Manager.Settings
{
	/// <summary>
	/// PaneOrderSettings class.
	/// </summary>
	public class PaneOrderSettings : IPaneOrderSettings
	{
		/// <summary>
		/// Kept in memory only; it is never written to the settings store and starts empty for each
		/// instance.
		/// </summary>
		private IEnumerable<PaneOrderModel> DefaultTabOrder { get; set; } = Array.Empty<PaneOrderModel>();

		/// <summary>
		/// One settings client per process; if its construction throws, the error is logged and
		/// null is cached for every later instance.
		/// </summary>
		private static readonly Lazy<Utilities.Atlas.Settings.IAtlasSettingsClient> Instance =
			new Lazy<Utilities.Atlas.Settings.IAtlasSettingsClient>(() =>
			{
				try
				{
					return new Utilities.Atlas.Settings.SettingsClient();
				}
				catch (Exception ex)
				{
					OfficeLogger.Error(ex);
					return null;
				}
			});

		private readonly Utilities.Atlas.Settings.IAtlasSettingsClient _settingsClient;

		/// <summary>
		/// Initializes a new instance of the <see cref="PaneOrderSettings" /> class.
		/// </summary>
		public PaneOrderSettings(Utilities.Atlas.Settings.IAtlasSettingsClient settingsClient = null)
		{
			// An injected client takes precedence over the shared one.
			_settingsClient = settingsClient ?? Instance.Value;
		}

		/// <summary>
		/// Gets the allow drag and drop tabs setting.
		/// </summary>
		/// <returns>Whether its allowed or not.</returns>
		public bool GetAllowDragAndDropTabsSetting()
		{
			try
			{
				// Missing, unreadable or non-boolean stored values all yield true.
				return GetSettingValue("RalroMex/Sidebar", "AllowDragAndDropTabs", true);
			}
			catch (Exception ex)
			{
				OfficeLogger.Error(ex);
				return true;
			}
		}

		/// <summary>
		/// Saves the allow drag and drop tabs setting.
		/// </summary>
		/// <param name="allowDragAndDropTabs">if set to <c>true</c> [allow drag and drop tabs].</param>
		public void SaveAllowDragAndDropTabsSetting(bool allowDragAndDropTabs)
		{
			SetSettingValue("RalroMex/Sidebar", "AllowDragAndDropTabs", allowDragAndDropTabs);
		}

		/// <summary>
		/// Gets the current tab order.
		/// </summary>
		/// <returns>The pane order models.</returns>
		public IEnumerable<PaneOrderModel> GetCurrentTabOrder()
		{
			try
			{
				// Tab order is kept per host application, under a path ending in the application's
				// short name.
				var sidebarSettings =
					GetSettingValue("RalroMex/Sidebar/" +
					                Globals.OfficeAppInfo?.ShortName,
						"CurrentTabOrder");

				// Nothing stored, or a read failure, gives an empty order rather than null.
				if (string.IsNullOrEmpty(sidebarSettings))
				{
					return Array.Empty<PaneOrderModel>();
				}

				// Text holding only the JSON literal null deserializes to null and is returned as
				// it is.
				return JsonConvert.DeserializeObject<PaneOrderModel[]>(sidebarSettings);
			}
			catch (Exception ex)
			{
				OfficeLogger.Error(ex);
				return Array.Empty<PaneOrderModel>();
			}
		}

		/// <summary>
		/// Saves the current tab order.
		/// </summary>
		/// <param name="paneModels">The pane models.</param>
		public void SaveCurrentTabOrder(IEnumerable<PaneOrderModel> paneModels)
		{
			try
			{
				var json = JsonConvert.SerializeObject(paneModels);
				SetSettingValue("RalroMex/Sidebar/" +
				                Globals.OfficeAppInfo?.ShortName,
					"CurrentTabOrder", json);
			}
			catch (Exception ex)
			{
				OfficeLogger.Error(ex);
			}
		}

		/// <summary>
		/// Gets the default tab order.
		/// </summary>
		/// <returns>The tab order models.</returns>
		public IEnumerable<PaneOrderModel> GetDefaultTabOrder()
		{
			return DefaultTabOrder;
		}

		/// <summary>
		/// Saves the default tab order.
		/// </summary>
		/// <param name="paneModels">The pane models.</param>
		public void SaveDefaultTabOrder(IEnumerable<PaneOrderModel> paneModels)
		{
			// Each model is copied so later changes to the caller's objects do not alter the
			// stored default.
			DefaultTabOrder = paneModels.Select(x => new PaneOrderModel(x)).ToArray();
		}

		private string GetSettingValue(string path, string name)
		{
			try
			{
				// Any store failure is logged and reported as null, which the bool overload turns
				// into its default.
				return _settingsClient.GetValue(FixPath(path), name);
			}
			catch (Exception ex)
			{
				OfficeLogger.Error(ex);
				return null;
			}
		}

		private void SetSettingValue(string path, string name, string value)
		{
			try
			{
				_settingsClient.SetValue(FixPath(path), name, value);
			}
			catch (Exception ex)
			{
				OfficeLogger.Error(ex);
			}
		}

		private bool GetSettingValue(string path, string key, bool defaultValue)
		{
			var val = GetSettingValue(path, key);
			// bool.TryParse accepts "True"/"false" in any case, which matches what bool.ToString
			// writes.
			return bool.TryParse(val, out var result) ? result : defaultValue;
		}

		private void SetSettingValue(string path, string key, bool value)
		{
			SetSettingValue(path, key, value.ToString());
		}

		/// <summary>
		/// The Atlas settings use "/" instead of "\" as a separator
		/// </summary>
		/// <param name="path">Path for the specific setting</param>
		private static string FixPath(string path)
		{
			// For example "RalroMex\\Sidebar" becomes "RalroMex/Sidebar"; null passes through as
			// null.
			return path?.Replace("\\", "/");
		}
	}
}
