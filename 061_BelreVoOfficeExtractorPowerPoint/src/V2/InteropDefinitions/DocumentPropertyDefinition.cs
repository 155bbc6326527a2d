/*
 * Maps a DocumentPropertyEntry onto the DocumentProperty schema that DocumentPropertiesQuery
 * queries; the entry is a helper object from OfficeInterop.V2.Helpers, not an interop type. Every
 * method returns a member the entry already holds, so no COM call or conversion happens in this
 * file. Name and Type describe the property, and five typed accessors carry its value as a string,
 * double, int, bool or DateTime.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
	using global::System;
	using global::System.Diagnostics.CodeAnalysis;
	using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
	using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
	using Attributes;
	using OfficeInterop.V2.Helpers;
	using V2.Querying.Queries;

	[ExcludeFromCodeCoverage]
	[InteropDefinition(typeof(DocumentProperty), typeof(DocumentPropertiesQuery))]
	public static class DocumentPropertyDefinition {
		public static string Name( DocumentPropertyEntry e ) => e.Name;

		public static DocumentPropertyType? Type( DocumentPropertyEntry e ) => e.Type;

		/// <summary>
		/// Each value accessor passes its entry field through unchanged, including null, so which
		/// accessors carry a value depends entirely on how the entry was filled.
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage( "Style", "IDE0046:Convert to conditional expression", Justification = "<Pending>" )]
		public static string StringValue( DocumentPropertyEntry e ) => e.StringValue;

		[System.Diagnostics.CodeAnalysis.SuppressMessage( "Style", "IDE0046:Convert to conditional expression", Justification = "<Pending>" )]
		public static double? FloatValue( DocumentPropertyEntry e ) => e.FloatValue;

		[System.Diagnostics.CodeAnalysis.SuppressMessage( "Style", "IDE0046:Convert to conditional expression", Justification = "<Pending>" )]
		public static int? NumberValue( DocumentPropertyEntry e ) => e.NumberValue;

		[System.Diagnostics.CodeAnalysis.SuppressMessage( "Style", "IDE0046:Convert to conditional expression", Justification = "<Pending>" )]
		public static bool? BooleanValue( DocumentPropertyEntry e ) => e.BooleanValue;

		[System.Diagnostics.CodeAnalysis.SuppressMessage( "Style", "IDE0046:Convert to conditional expression", Justification = "<Pending>" )]
		public static DateTime? DateValue( DocumentPropertyEntry e ) => e.DateValue;
	}
}
