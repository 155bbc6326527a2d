/*
 * Picks the title, body and default styles out of a PowerPoint TextStyles collection by
 * PpTextStyleType and hands each one to TextStyleDefinition. This starts the chain from TextStyles
 * to TextStyle to TextStyleLevel, and from there to paragraph format and font. The indexer is
 * called directly, so a failing lookup throws instead of yielding null.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using INTEROP = Microsoft.Office.Interop.PowerPoint;
	using Attributes;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(TextStyles), typeof(TextStylesQuery))]
	public static class TextStylesDefinition {
		[InteropNavigation( typeof( TextStyleDefinition ) )]
		public static INTEROP.TextStyle Title( INTEROP.TextStyles ts ) => ts[ INTEROP.PpTextStyleType.ppTitleStyle ];

		[InteropNavigation( typeof( TextStyleDefinition ) )]
		public static INTEROP.TextStyle Body( INTEROP.TextStyles ts ) => ts[ INTEROP.PpTextStyleType.ppBodyStyle ];

		[InteropNavigation( typeof( TextStyleDefinition ) )]
		public static INTEROP.TextStyle Default( INTEROP.TextStyles ts ) => ts[ INTEROP.PpTextStyleType.ppDefaultStyle ];
	}
}
