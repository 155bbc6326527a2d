/*
 * Describes one outline level of a text style. The level number comes from context, and the
 * level's paragraph format and font are passed on to ParagraphFormatDefinition and FontDefinition.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using INTEROP = Microsoft.Office.Interop.PowerPoint;
	using Attributes;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(TextStyleLevel), typeof(TextStyleLevelsQuery))]
	public static class TextStyleLevelDefinition {
		/// <summary>
		/// Takes no interop object and is marked InteropContext. Its name matches the PassIndex
		/// value "level" that TextStyleDefinition.Levels sets.
		/// </summary>
		[InteropContext]
		[System.Diagnostics.CodeAnalysis.SuppressMessage( "Design", "CA1062:Validate arguments of public methods", Justification = "<Pending>" )]
		public static int? Level { get; }

		[InteropNavigation( typeof( ParagraphFormatDefinition ) )]
		public static INTEROP.ParagraphFormat ParagraphFormat( INTEROP.TextStyleLevel tsl ) => tsl.ParagraphFormat;

		[InteropNavigation( typeof( FontDefinition ) )]
		public static INTEROP.Font Font( INTEROP.TextStyleLevel tsl ) => tsl.Font;
	}
}
