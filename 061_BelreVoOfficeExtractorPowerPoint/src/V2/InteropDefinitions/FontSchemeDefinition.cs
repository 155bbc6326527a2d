/*
 * Reads the six theme font names of a ThemeFontScheme into the FontScheme schema: the major and
 * minor fonts for the Latin, East Asian and complex-script slots. Each method runs the whole
 * lookup inside SafeAccessor.TryGet and returns null when TryGet reports failure.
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
	[InteropDefinition( typeof( FontScheme ), typeof( FontSchemeQuery ) )]
	public static class FontSchemeDefinition {
		public static string LatinMajorFont( ThemeFontScheme fs ) {
			// The lambda covers MajorFont, Item and Name together, so a failure at any step of the
			// chain yields null. The other five methods differ only in MajorFont versus MinorFont
			// and in the MsoFontLanguageIndex they pass.
			if( !SafeAccessor.TryGet<string>( () => fs.MajorFont.Item( MsoFontLanguageIndex.msoThemeLatin ).Name, out var name ) ) { return null; }

			return name;
		}

		public static string LatinMinorFont( ThemeFontScheme fs ) {
			if( !SafeAccessor.TryGet<string>( () => fs.MinorFont.Item( MsoFontLanguageIndex.msoThemeLatin ).Name, out var name ) ) { return null; }

			return name;
		}

		public static string EastAsianMajorFont( ThemeFontScheme fs ) {
			if( !SafeAccessor.TryGet<string>( () => fs.MajorFont.Item( MsoFontLanguageIndex.msoThemeEastAsian ).Name, out var name ) ) { return null; }

			return name;
		}

		public static string EastAsianMinorFont( ThemeFontScheme fs ) {
			if( !SafeAccessor.TryGet<string>( () => fs.MinorFont.Item( MsoFontLanguageIndex.msoThemeEastAsian ).Name, out var name ) ) { return null; }

			return name;
		}

		public static string ComplexScriptMajorFont( ThemeFontScheme fs ) {
			if( !SafeAccessor.TryGet<string>( () => fs.MajorFont.Item( MsoFontLanguageIndex.msoThemeComplexScript ).Name, out var name ) ) { return null; }

			return name;
		}

		public static string ComplexScriptMinorFont( ThemeFontScheme fs ) {
			if( !SafeAccessor.TryGet<string>( () => fs.MinorFont.Item( MsoFontLanguageIndex.msoThemeComplexScript ).Name, out var name ) ) { return null; }

			return name;
		}
	}
}
