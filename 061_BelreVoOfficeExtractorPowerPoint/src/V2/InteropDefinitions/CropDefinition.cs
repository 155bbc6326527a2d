/*
 * Exposes the eight Office Crop measurements to the Crop schema: picture offset and size, plus
 * shape position and size. PictureFormatDefinition.Crop is the navigation that leads here. Each
 * method returns the property directly, so this code never returns null, and any exception from
 * the COM read reaches the caller.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using CORE = Microsoft.Office.Core;
	using Attributes;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(Crop), typeof(CropQuery))]
	public static class CropDefinition {
		public static float? PictureOffsetX( CORE.Crop c ) => c.PictureOffsetX;

		public static float? PictureOffsetY( CORE.Crop c ) => c.PictureOffsetY;

		public static float? PictureWidth( CORE.Crop c ) => c.PictureWidth;

		public static float? PictureHeight( CORE.Crop c ) => c.PictureHeight;

		public static float? ShapeLeft( CORE.Crop c ) => c.ShapeLeft;

		public static float? ShapeTop( CORE.Crop c ) => c.ShapeTop;

		public static float? ShapeWidth( CORE.Crop c ) => c.ShapeWidth;

		public static float? ShapeHeight( CORE.Crop c ) => c.ShapeHeight;
	}
}
