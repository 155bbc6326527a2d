/*
 * Reads image adjustments from a PowerPoint PictureFormat for the PictureFormat schema.
 * Brightness, contrast and the four crop margins are returned directly, the color type goes
 * through PictureEnumConverter, the transparency color goes through ColorConverter, and the
 * transparent-background flag becomes a bool. Crop hands its Office Crop object on to
 * CropDefinition, which reads the detailed crop geometry.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using Converters;
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using OfficeInterop.Helpers;
	using Microsoft.Office.Core;
	using Attributes;
	using INTEROP = Microsoft.Office.Interop.PowerPoint;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(global::BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.PictureFormat), typeof(PictureFormatQuery))]
	public static class PictureFormatDefinition {
		public static float? Brightness( INTEROP.PictureFormat pf ) => pf.Brightness;

		public static float? Contrast( INTEROP.PictureFormat pf ) => pf.Contrast;

		public static float? CropLeft( INTEROP.PictureFormat pf ) => pf.CropLeft;

		public static float? CropTop( INTEROP.PictureFormat pf ) => pf.CropTop;

		public static float? CropRight( INTEROP.PictureFormat pf ) => pf.CropRight;

		public static float? CropBottom( INTEROP.PictureFormat pf ) => pf.CropBottom;

		public static PictureColorType? ColorType( INTEROP.PictureFormat pf ) {
			if( !SafeAccessor.TryGet<MsoPictureColorType>( () => pf.ColorType, out var colorType ) ) { return null; }

			return PictureEnumConverter.ConvertPictureColorType( colorType );
		}

		public static string TransparencyColor( INTEROP.PictureFormat pf ) {
			// Reads the color as an int OLE value. If SafeAccessor.TryGet reports failure the
			// result is null; otherwise OleToHexColor produces the string.
			if( !SafeAccessor.TryGet<int>( () => pf.TransparencyColor, out var color ) ) { return null; }

			return ColorConverter.OleToHexColor( color );
		}

		public static bool? TransparentBackground( INTEROP.PictureFormat pf ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => pf.TransparentBackground, out var transparentBackground ) ) { return null; }

			// Only msoTrue maps to true, and every other tri-state value gives false.
			return transparentBackground == MsoTriState.msoTrue;
		}

		[InteropNavigation( typeof( CropDefinition ) )]
		public static Microsoft.Office.Core.Crop Crop( INTEROP.PictureFormat pf ) => pf.Crop;
	}
}
