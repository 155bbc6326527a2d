/*
 * Extension helpers that turn nullable and string input into concrete values with fallbacks and
 * bridge bools to the Office tri-state enum.
 */
using System;
using Microsoft.Office.Core;

namespace BelreVo.Utilities.Office.Finster.Utilities
{
	internal static class Extensions
	{
		public static bool Flag( this bool? value ) => value.HasValue && value.Value;
		public static T DefaultValue<T>( this T? value, T defaultValue ) where T : struct => value.HasValue ? value.Value : defaultValue;

		/// <summary>
		/// Goes through the value's string form; if Enum.TryParse rejects that text, defaultValue
		/// is returned.
		/// </summary>
		public static To Convert<To, From>( this From value, To defaultValue ) where To : struct, IConvertible where From : struct, IConvertible
		{
			To to;
			return Enum.TryParse( value.ToString(), out to ) ? to : defaultValue;
		}

		public static MsoTriState TriState( this bool? value ) => value.Flag() ? MsoTriState.msoTrue : MsoTriState.msoFalse;

		public static double Double( this string s )
		{
			double val;
			// Null or unparsable text gives 0.
			return double.TryParse( s, out val ) ? val : 0;
		}

		public static bool HasTextFrame( this Microsoft.Office.Interop.PowerPoint.Shape shape ) => shape.HasTextFrame == MsoTriState.msoTrue;
	}
}
