/*
 * Turns a PowerPoint TextStyle into its list of outline levels and hands each level to
 * TextStyleLevelDefinition.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using INTEROP = Microsoft.Office.Interop.PowerPoint;
	using Attributes;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(TextStyle), typeof(TextStyleQuery))]
	public static class TextStyleDefinition {
		/// <summary>
		/// Will create multiple TextStyleLevels with indexes from 1 to LevelsCount
		/// </summary>
		[InteropIndexed( typeof(TextStyleLevelDefinition), nameof(LevelsCount), PassIndex = "level", IndexOffset = 1 )]
		public static INTEROP.TextStyleLevel Levels( INTEROP.TextStyle ts, int index ) => ts.Levels[ index ];

		[InteropExclude]
		public static int? LevelsCount( INTEROP.TextStyle ts ) => 5;
	}
}
