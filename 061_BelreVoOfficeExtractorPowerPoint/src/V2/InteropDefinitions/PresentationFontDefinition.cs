/*
 * Reads the name and embedded flag of a PowerPoint Font for the PresentationFont schema.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using OfficeInterop.Helpers;
	using Microsoft.Office.Core;
	using INTEROP = Microsoft.Office.Interop.PowerPoint;
	using Attributes;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(PresentationFont), typeof(PresentationFontsQuery))]
	public static class PresentationFontDefinition {
		public static string Name( INTEROP.Font f ) => f.Name;

		/// <summary>
		/// This read is guarded by SafeAccessor.TryGet, so a failed read gives null, while Name
		/// above reads the property directly. Only msoTrue means embedded.
		/// </summary>
		public static bool? Embedded( INTEROP.Font f ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => f.Embedded, out var isEmbedded ) ) { return null; }

			return isEmbedded == MsoTriState.msoTrue;
		}
	}
}
