/*
 * Reads callout settings from a PowerPoint CalloutFormat and turns each into a nullable value for
 * the Callout schema, which the attribute pairs with CalloutQuery. Tri-state flags become bool,
 * Office callout enums go through CalloutEnumConverter, and the three measurements are returned as
 * they are. A read that goes through SafeAccessor.TryGet yields null when TryGet reports failure,
 * while the plain float reads catch nothing.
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
	[InteropDefinition(typeof(Callout), typeof(CalloutQuery))]
	public static class CalloutDefinition {
		public static bool? Accent( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => cf.Accent, out var accent ) ) { return null; }

			// Only msoTrue counts as true, so msoFalse, msoTriStateMixed or any other value gives
			// false.
			return accent == MsoTriState.msoTrue;
		}

		public static CalloutAngleType? Angle( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoCalloutAngleType>( () => cf.Angle, out var angle ) ) { return null; }

			return CalloutEnumConverter.ConvertCalloutAngle( angle );
		}

		public static bool? AutoAttach( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => cf.AutoAttach, out var autoAttach ) ) { return null; }

			return autoAttach == MsoTriState.msoTrue;
		}

		public static bool? AutoLength( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => cf.AutoLength, out var autoLength ) ) { return null; }

			return autoLength == MsoTriState.msoTrue;
		}

		public static bool? Border( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoTriState>( () => cf.Border, out var border ) ) { return null; }

			return border == MsoTriState.msoTrue;
		}

		/// <summary>
		/// This read is not wrapped in SafeAccessor, so an exception from the property reaches the
		/// caller, and this code never returns null here.
		/// </summary>
		public static float? Drop( INTEROP.CalloutFormat cf ) => cf.Drop;

		public static CalloutDropType? DropType( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoCalloutDropType>( () => cf.DropType, out var dropType ) ) { return null; }

			return CalloutEnumConverter.ConvertCalloutDropType( dropType );
		}

		public static float? Gap( INTEROP.CalloutFormat cf ) => cf.Gap;

		public static float? Length( INTEROP.CalloutFormat cf ) => cf.Length;

		public static CalloutType? Type( INTEROP.CalloutFormat cf ) {
			if( !SafeAccessor.TryGet<MsoCalloutType>( () => cf.Type, out var type ) ) { return null; }

			return CalloutEnumConverter.ConvertCalloutType( type );
		}
	}
}
