using System.Windows;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas.Settings;

namespace BelreVo.COIWidgets.CoiHook
{
	/// <summary>
	/// Default is 0, so an unset value falls back to automatic selection.
	/// </summary>
	public enum TernaryElementSettings
	{
		/// <summary>
		/// Autopick the highest priority setting based on folder
		/// </summary>
		Default = 0,
		Option1 = 1,
		Option2 = 2
	}
}
