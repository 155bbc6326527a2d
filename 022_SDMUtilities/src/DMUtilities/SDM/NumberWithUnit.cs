using System;
using System.Collections.Generic;
using System.Globalization;
using EvtaTra.Utilities.ExtensionMethods;
using SDMUtilities.Utilities;

namespace DMUtilities.SDM
{
	/// <summary>
	/// A univeral ToString() method should not be introduced, as rather than structs, live DataItems are encouraged.
	/// For this reason, user-facing methods should receive the DataItem itself to convert it to a string.
	///
	/// ToString() should only be used for debugging/logging, never for user-facing content.
	/// </summary>
	public struct NumberWithUnit
	{
		/// <summary>
		/// Returned through the out parameter whenever parsing fails, so callers never get an
		/// uninitialised value; its factor of 0 makes DisplayValue 0.
		/// </summary>
		private static readonly NumberWithUnit Empty = new NumberWithUnit("", "", 0, 0);

		public readonly double Value;
		public readonly string UnitString;
		public readonly int Factor;
		public readonly string OriginalString;

		/// <summary>
		/// The parsed number scaled by its unit factor, e.g. "2.5m" with a factor of 1000000 would
		/// give 2500000. Value keeps the number as written.
		/// </summary>
		public double DisplayValue => (Value * Factor);

		private NumberWithUnit(string originalString, string unitString, double value, int factor)
		{
			this.OriginalString = originalString;
			this.UnitString = unitString;
			this.Value = value;
			this.Factor = factor;
		}

		/// <summary>
		/// Note: If we need to extract negative numbers (those indicated with brackets), we can use NumberStyles.AllowParentheses
		/// for parsing the double value.
		/// </summary>
		public static bool TryParse(string numberString, IFormatProvider formatProvider, out NumberWithUnit numberWithUnit)
		{
			// Parsing needs a known unit; text with no supported unit returns false even if it is
			// a plain number.
			var unitString = NumberFormatParser.SupportedUnitsFactors.GetFirstUnitMatch(numberString);
			if (!String.IsNullOrEmpty(unitString) &&
				Double.TryParse(numberString.RemoveAllIgnoringCase(unitString).Trim(new List<char>(NumberFormatParser.SupportedCurrencySymbols).ToArray()).Trim(),
					NumberStyles.Number, formatProvider, out var doubleVal))
			{
				numberWithUnit = new NumberWithUnit(numberString, unitString, doubleVal, NumberFormatParser.SupportedUnitsFactors[unitString]);
				return true;
			}
			numberWithUnit = Empty;
			return false;
		}

		public static bool TryParse(string numberString, out NumberWithUnit numberWithUnit)
		{
			// Fixed en-US formatting means "1,234.5" parses with the comma as a thousands
			// separator whatever the user's culture.
			return TryParse(numberString, CultureInfo.GetCultureInfo("en-US").NumberFormat, out numberWithUnit);
		}
	}
}
