using System;
using System.Collections.Generic;
using System.Linq;
using System.IO.Packaging;

namespace BelreVo.Platform.Presentation.Theming {
	/// <summary>
	/// Provides details about a theme, including the name and corresponding color for the theme, 
	/// which is necessary because of the way Themes are simply named "Carbon" and "Quartz" but
	/// come from different companies.
	/// </summary>
	public class ThemeInfo {
		/// <summary>
		/// Known Themes.
		/// </summary>
		public static ThemeInfo Carbon = new ThemeInfo("BelreVo", "Carbon");
		/// <summary>
		/// Both known themes share one name and differ only by Color, so lookups must match on both
		/// fields together.
		/// </summary>
		public static ThemeInfo Quartz = new ThemeInfo("BelreVo", "Quartz");
		
		/// <summary>
		/// THE default theme.
		/// </summary>
		public static readonly ThemeInfo DefaultTheme = Carbon;
		
		/// <summary>
		/// A collection of all known themes.
		/// </summary>
		private static HashSet<ThemeInfo> _knownThemes = new HashSet<ThemeInfo> {Carbon, Quartz};

		/// <summary>
		/// Keyed by reference, since ThemeInfo does not override Equals or GetHashCode; only the
		/// static instances above will ever be found here.
		/// </summary>
		private static Dictionary<ThemeInfo, IEnumerable<Uri>> _themeResources = new Dictionary<ThemeInfo, IEnumerable<Uri>> {
			{ Carbon, new [] {new Uri("pack://application:,,,/BelreVo.Platform.Presentation;component/Themes/Carbon.xaml")} },
			{ Quartz, new [] {new Uri("pack://application:,,,/BelreVo.Platform.Presentation;component/Themes/Quartz.xaml")} }
		};
		
		/// <summary>
		/// The name of the theme.
		/// </summary>
		public string Name { get; private set; }

		/// <summary>
		/// The color of the theme.
		/// </summary>
		public string Color { get; private set; }

		/// <summary>
		/// 'pack'
		/// </summary>
		private string _uriSchemePack = PackUriHelper.UriSchemePack;
		
		/// <summary>
		/// Initializes a new instance of ThemeInfo
		/// </summary>
		private ThemeInfo() {}

		/// <summary>
		/// Initializes a new instance of ThemeInfo and specifies the name and color for the theme.
		/// </summary>
		/// <param name="name">The name for the theme.</param>
		/// <param name="color">The color for the theme.</param>
		internal ThemeInfo(string name, string color) {
			Name = name;
			Color = color;
		}

		/// <summary>
		/// A null or unregistered theme falls back to the Carbon resources, so callers always get a
		/// usable list and never a missing-key exception.
		/// </summary>
		public static IEnumerable<Uri> GetResources(ThemeInfo theme) {
			if (theme == null || !_themeResources.ContainsKey(theme))
				return _themeResources[Carbon];
			return _themeResources[theme];
		}

		/// <summary>
		/// Returns null when no known theme matches both the name and the color exactly; the
		/// comparison is ordinal and case-sensitive.
		/// </summary>
		public static ThemeInfo GetKnownTheme(string name, string color) {
			return _knownThemes
				.FirstOrDefault(kt => kt.Name == name && kt.Color == color);
		}
	}
}
