/*
 * Reads text effect settings from a PowerPoint TextEffectFormat for the TextEffectFormat schema.
 * Four tri-state flags go through SafeAccessor.TryGet: they become null when TryGet reports
 * failure, true for msoTrue and false for any other value. Tracking, FontSize and FontName are
 * returned directly, so their COM exceptions are not caught.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using OfficeInterop.Helpers;
	using Microsoft.Office.Core;
	using Attributes;
	using INTEROP = Microsoft.Office.Interop.PowerPoint;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(global::BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.TextEffectFormat), typeof(TextEffectFormatQuery))]
	public static class TextEffectFormatDefinition {
		public static bool? FontBold( INTEROP.TextEffectFormat tef ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => tef.FontBold, out var fontBold ) ) { return null; }

			return fontBold == MsoTriState.msoTrue;
		}

		public static bool? FontItalic( INTEROP.TextEffectFormat tef ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => tef.FontItalic, out var fontItalic ) ) { return null; }

			return fontItalic == MsoTriState.msoTrue;
		}

		/// <summary>
		/// Returned without SafeAccessor, so this code never returns null here, and a failing read
		/// throws to the caller.
		/// </summary>
		public static float? Tracking( INTEROP.TextEffectFormat tef ) => tef.Tracking;

		public static bool? RotatedChars( INTEROP.TextEffectFormat tef ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => tef.RotatedChars, out var rotatedChars ) ) { return null; }

			return rotatedChars == MsoTriState.msoTrue;
		}

		public static bool? NormalizedHeight( INTEROP.TextEffectFormat tef ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => tef.NormalizedHeight, out var normalizedHeight ) ) { return null; }

			return normalizedHeight == MsoTriState.msoTrue;
		}

		public static bool? KernedPairs( INTEROP.TextEffectFormat tef ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => tef.KernedPairs, out var kernedPairs ) ) { return null; }

			return kernedPairs == MsoTriState.msoTrue;
		}

		public static float? FontSize( INTEROP.TextEffectFormat tef ) => tef.FontSize;

		public static string FontName( INTEROP.TextEffectFormat tef ) => tef.FontName;
	}
}
