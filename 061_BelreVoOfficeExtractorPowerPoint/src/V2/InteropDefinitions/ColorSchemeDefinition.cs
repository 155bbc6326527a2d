/*
 * Extracts the twelve theme colors of a ThemeColorScheme for the ColorScheme schema, with one
 * public method per MsoThemeColorSchemeIndex slot. Each method delegates to the private Color
 * helper, so the lookup and the conversion live in one place.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using Converters;
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using OfficeInterop.Helpers;
	using Microsoft.Office.Core;
	using Attributes;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(ColorScheme), typeof(ColorSchemeQuery))]
	public static class ColorSchemeDefinition {
		/// <summary>
		/// Looks up the slot with Colors(idx), reads its RGB value and passes it to
		/// ColorConverter.OleToHexColor, then returns that string. Nothing here catches exceptions,
		/// so a failed lookup reaches the caller instead of turning into null. Adding a slot needs
		/// only another one-line method that passes its index.
		/// </summary>
		private static string Color( ThemeColorScheme cs, MsoThemeColorSchemeIndex idx ) => ColorConverter.OleToHexColor( cs.Colors( idx ).RGB );

		public static string Dark1( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeDark1 );

		public static string Light1( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeLight1 );

		public static string Dark2( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeDark2 );

		public static string Light2( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeLight2 );

		public static string Accent1( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeAccent1 );

		public static string Accent2( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeAccent2 );

		public static string Accent3( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeAccent3 );

		public static string Accent4( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeAccent4 );

		public static string Accent5( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeAccent5 );

		public static string Accent6( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeAccent6 );

		public static string Hyperlink( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeHyperlink );

		public static string FollowedHyperlink( ThemeColorScheme cs ) => Color( cs, MsoThemeColorSchemeIndex.msoThemeFollowedHyperlink );
	}
}
