/*
 * Works out which number conventions a set of numeric strings could be written in: US, French,
 * Italian, Indian and a Swiss variant grouped with apostrophes. It also parses a string under a
 * chosen convention and tests mshtml text ranges for a currency symbol or percent sign next to
 * them. To guess cultures, each value goes through IsPossibleNumber, is normalized by
 * PreprocessNumberString and ClearAndTrimNumber, and is matched against per-culture regexes built
 * from one template. The matches are intersected across values and ranked by hit count. Parsing
 * uses the same normalization, strips a leading minus or enclosing parentheses before
 * double.TryParse, and negates afterwards. The static character sets and unit factors are shared
 * by every caller.
 */
using SDMUtilities.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Models;

namespace SDMUtilities.Utilities
{
	public static class NumberFormatParser
	{
		public static HashSet<char> NumericCharacters = new HashSet<char> { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9' };
		/// <summary>
		/// Besides digits, this set covers separators, signs, parentheses, percent, the letter x
		/// and the fullwidth and curly forms, so IsPossibleNumber accepts raw text before any
		/// standardization.
		/// </summary>
		public static HashSet<char> CharactersAllowedInNumber = new HashSet<char>(NumericCharacters) { ' ', ',', '.', '(', ')', '-', '+', '’', '\'', '%', 'x', '％', '，' };
		/// <summary>
		/// Pairs of (from, to) applied by PreprocessNumberString, which map fullwidth percent,
		/// fullwidth comma and the right single quotation mark to ASCII, so the regexes only meet
		/// ASCII separators.
		/// </summary>
		public static HashSet<Tuple<char, char>> CharactersNeedToBeStandardized = new HashSet<Tuple<char, char>> { new Tuple<char, char>('％', '%'), new Tuple<char, char>('，', ','), new Tuple<char, char>('’', '\'') };
		public static HashSet<char> SupportedCurrencySymbols = new HashSet<char> { '$', '¥', '€', '£' };
		/// <summary>
		/// A public, assignable static; NumbersAreMappable reads whatever factor set it holds at
		/// call time.
		/// </summary>
		public static SupportedNumberUnits SupportedUnitsFactors = SupportedNumberUnits.Default;

		public static List<CultureInfo> GetAllSupportedCultureInfo()
		{
			// Four system cultures; the Swiss variant is added only when it could be built, so the
			// list has four or five entries.
			var cultures = new[] { "en-US", "fr-FR", "it-IT", "hi-IN" }
				.Select<string, CultureInfo>(CultureInfo.GetCultureInfo)
				.ToList();

			var oldSwitzerlandCulture = GetOldSwitzerlandCulture();
			if (oldSwitzerlandCulture != null)
			{
				cultures.Add(oldSwitzerlandCulture);
			}

			return cultures;
		}

		/// <summary>
		/// One template per culture, where === stands for the quantifier on decimal digits. For
		/// example, en-US accepts 1,234,567.89, and the second hi-IN branch accepts 12,34,567.5
		/// (pairs, then a final group of three). Only digits and separators are expected, since
		/// ClearAndTrimNumber runs first.
		/// </summary>
		private static readonly Dictionary<CultureInfo, string> BaseRegexPatternFormats = new Dictionary<CultureInfo, string>
				{
					{ new CultureInfo("en-US"), @"^\d{1,3}(,\d{3})*(\.\d===)?$" },
					{ new CultureInfo("it-IT"), @"^\d{1,3}(\.\d{3})*(,\d===)?$" },
					{ new CultureInfo("fr-FR"), @"^\d{1,3}(\s\d{3})*(,\d===)?$" },
					{ new CultureInfo("hi-IN"), @"^(\d{1,3}(\.\d===)?|\d{1,2}(,\d{2})*(,\d{3})(\.\d===)?)$" },
					{ new CultureInfo("de-CH"), @"^\d{1,3}(\'\d{3})*(\.\d===)?$" },
				};

		/// <summary>
		/// === becomes +, so any number of decimals is allowed.
		/// </summary>
		private static readonly Dictionary<CultureInfo, Regex> RegexUnlimitedDecimalsFormats = BaseRegexPatternFormats
				.ToDictionary(i => i.Key, i => new Regex(i.Value.Replace("===", "+"), RegexOptions.IgnoreCase));

		/// <summary>
		/// === becomes {0,2}, so at most two decimals are allowed; this is used to settle values
		/// such as 1,234, where the comma could be grouping or decimal.
		/// </summary>
		private static readonly Dictionary<CultureInfo, Regex> RegexMaxTwoDecimalsFormats = BaseRegexPatternFormats
				.ToDictionary(i => i.Key, i => new Regex(i.Value.Replace("===", "{0,2}"), RegexOptions.IgnoreCase));

		/// <summary>
		/// Returns an empty string for the null extent, and otherwise the trimmed text, with a
		/// minus or parentheses removed when negatives are not exported.
		/// </summary>
		public static string ProcessTextExtentIntoNumberForm(TextExtent block, bool shouldExportNegative, CultureInfo cultureUsedForParsing = null)
		{
			if (block == TextExtent.Null)
			{
				return string.Empty;
			}

			var text = block.Text.Trim();
			if (!shouldExportNegative)
			{
				text = TrimNegativeNumberString(text);
			}

			double result;
			// A successful NumberStyles.Number parse is written back in invariant form, e.g.
			// 1.234,5 under it-IT becomes 1234.5. Text that fails to parse, including
			// parenthesized negatives that this style rejects, is returned as is.
			if (cultureUsedForParsing != null && double.TryParse(text, NumberStyles.Number, cultureUsedForParsing.NumberFormat, out result))
			{
				return result.ToString(CultureInfo.InvariantCulture);
			}

			return text;
		}

		public static List<CultureInfo> GuessPossibleCultures(IList<string> values)
		{
			try
			{
				var possibleNumbers = new List<string>();
				var remainingCultures = GetAllSupportedCultureInfo();
				// Hit counts come only from the unlimited-decimal pass and later decide the final
				// order.
				var cultureHitMapping = remainingCultures.ToDictionary(culture => culture, culture => 0);
				foreach (var value in values)
				{
					string trimmedValue;
					// Values that are not numeric are skipped; numeric ones are recorded without a
					// leading minus or enclosing parentheses.
					if (IsPossibleNumber(value, out trimmedValue))
					{
						possibleNumbers.Add(trimmedValue);

						// A value that matches no pattern returns every culture, so it counts once
						// for each and leaves the intersection unchanged.
						var possibleCultures = GuessPossibleCultures(trimmedValue);
						foreach (var culture in possibleCultures)
						{
							cultureHitMapping[culture]++;
						}
						remainingCultures = remainingCultures.Intersect(possibleCultures).ToList();
					}
				}

				// When the surviving cultures disagree on the decimal separator, each number is
				// checked again against the two-decimal patterns. Example: 1,234 matches en-US,
				// it-IT, fr-FR and hi-IN, but with at most two decimals ,234 cannot be a fraction,
				// which leaves en-US and hi-IN.
				if (!remainingCultures.All(x =>
						x.NumberFormat.CurrencyDecimalSeparator == remainingCultures.First().NumberFormat.CurrencyDecimalSeparator))
				{
					foreach (var number in possibleNumbers)
					{
						var possibleCulturesForNumber = GuessPossibleCultures(number, RegexMaxTwoDecimalsFormats);

						remainingCultures = remainingCultures.Intersect(possibleCulturesForNumber).ToList();
					}
				}

				// An empty intersection with numeric input means the values conflict, so every
				// supported culture is offered again, ranked by hits.
				if (remainingCultures.Count == 0)
				{
					if (possibleNumbers.Count == 0)
					{
						return remainingCultures;
					}

					remainingCultures.AddRange(cultureHitMapping.Keys);
				}

				// OrderByDescending is stable, so sorting by current culture first and then by hit
				// count keeps the current culture ahead of cultures with equal hits.
				remainingCultures = remainingCultures
				  .OrderByDescending(i => i.Equals(CultureInfo.CurrentCulture))
				  .ToList();

				return remainingCultures.OrderByDescending(i => cultureHitMapping[i]).ToList();
			}
			catch (Exception exception)
			{
				// A failure returns null rather than a list.
				Logger.LogError("Failed to guess number format", exception);
				return null;
			}
		}

		public static List<CultureInfo> GuessPossibleCultures(IList<ICultureDependent> values)
		{
			return GuessPossibleCultures(values.Select(item => item.CultureDependentContent).ToList());
		}

		/// <summary>
		/// This culture is needed to support the old SDM numbering system on switzerland article tagging
		/// </summary>
		private static CultureInfo GetOldSwitzerlandCulture()
		{
			try
			{
				// GetCultureInfo returns a read-only instance, and the clone is writable so its
				// separators can be changed.
				var culture = CultureInfo.GetCultureInfo("de-CH").Clone() as CultureInfo;
				if (culture == null)
				{
					Logger.LogWarning("Failed to obtain de-CH culture info.");
				}
				else
				{
					// Apostrophe grouping and dot decimals for numbers, percents and currency,
					// matching the de-CH pattern, e.g. 1'234.50.
					culture.NumberFormat.NumberGroupSeparator = "'";
					culture.NumberFormat.PercentGroupSeparator = "'";
					culture.NumberFormat.CurrencyGroupSeparator = "'";
					culture.NumberFormat.NumberDecimalSeparator = ".";
					culture.NumberFormat.CurrencyDecimalSeparator = ".";
					culture.NumberFormat.PercentDecimalSeparator = ".";
				}
				return culture;
			}
			catch (Exception exception)
			{
				Logger.LogError(exception);
				// Null makes GetAllSupportedCultureInfo leave the variant out.
				return null;
			}
		}

		public static List<CultureInfo> GuessPossibleCultures(string cultureDependentContent)
		{
			return GuessPossibleCultures(cultureDependentContent, RegexUnlimitedDecimalsFormats);
		}

		private static List<CultureInfo> GuessPossibleCultures(string cultureDependentContent, Dictionary<CultureInfo, Regex> regexFormats)
		{
			try
			{
				// Drops a trailing percent sign, standardizes fullwidth characters, then removes
				// everything except digits, comma, dot, apostrophe and whitespace, so -$1,234.50
				// is matched as 1,234.50.
				var processed = PreprocessNumberString(cultureDependentContent);
				processed = ClearAndTrimNumber(processed);
				var cultures = GuessNumberFormatCultures(processed, regexFormats);
				// With no match every culture is returned instead of an empty list, so an
				// unrecognized value never narrows the guess.
				if (cultures == null || cultures.Count == 0)
				{
					cultures = GetAllSupportedCultureInfo();
				}

				return cultures;
			}
			catch (Exception exception)
			{
				Logger.LogError("failed to guess cultures for number: " + cultureDependentContent, exception);
				return null;
			}
		}

		/// <summary>
		/// Returns the cultures whose anchored pattern matches the whole string, in dictionary
		/// order.
		/// </summary>
		private static List<CultureInfo> GuessNumberFormatCultures(string cultureDependentContent, Dictionary<CultureInfo, Regex> regexFormats)
		{
			try
			{
				var cultures = new List<CultureInfo>();
				foreach (var info in regexFormats)
				{
					if (info.Value.IsMatch(cultureDependentContent))
					{
						cultures.Add(info.Key);
					}
				}
				return cultures;
			}
			catch (Exception exception)
			{
				Logger.LogError("failed to guess cultures for number: " + cultureDependentContent, exception);
				return null;
			}
		}

		public static List<CultureInfo> GuessPossibleCultures(ICultureDependent str)
		{
			return GuessPossibleCultures(str.CultureDependentContent);
		}

		public static bool TryParseUsingCulture(string number, CultureInfo culture, out double result)
		{
			// A null culture falls back to invariant formatting: comma grouping and dot decimals.
			if (culture == null)
			{
				culture = CultureInfo.InvariantCulture;
			}

			return TryParseUsingCulture(number, culture.NumberFormat, out result);
		}

		/// <summary>
		/// A trailing percent sign is dropped, so 12% parses as 12. The sign marker is removed
		/// before parsing and applied by negation when IsNegative reports one. Example: (1.234,5)
		/// with it-IT gives -1234.5.
		/// </summary>
		public static bool TryParseUsingCulture(string number, NumberFormatInfo numberFormat, out double result)
		{
			var numStr = PreprocessNumberString(number);

			var parseFlags = NumberStyles.Currency;

			// With the SdmIeBrowser feature off, Unicode currency symbols are removed and the
			// flags equal NumberStyles.Currency minus AllowCurrencySymbol. With it on, plain
			// NumberStyles.Currency also accepts the culture's currency symbol.
			if (!BelreVo.Utilities.Atlas.AtlasProductValidity.IsAtlasFeatureActive("SdmIeBrowser"))
			{
				numStr = Regex.Replace(numStr, @"\p{Sc}", "");
				parseFlags = NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite |
							NumberStyles.AllowLeadingSign | NumberStyles.AllowTrailingSign |
							NumberStyles.AllowParentheses | NumberStyles.AllowDecimalPoint |
							NumberStyles.AllowThousands;
			}

			bool decNegative = IsNegative(numStr, out numStr);

			var success = double.TryParse(numStr, parseFlags, numberFormat, out result);
			if (decNegative)
			{
				result = -result;
			}

			return success;
		}

		/// <summary>
		/// Some simple check to see if the value is a number. Should not be used as a checker of whether a string is valid for a given number format.
		/// </summary>
		public static bool IsPossibleNumber(string value, bool allowCurrencySymbol = false)
		{
			// Requires at least one digit, with every other character in
			// CharactersAllowedInNumber: 1,234.5 and (12)% pass, while 12 kg fails.
			if (String.IsNullOrWhiteSpace(value))
			{
				return false;
			}

			var valueChars = value;
			var containsNumbers = NumericCharacters.Any(character => valueChars.Contains(character));
			if (!containsNumbers)
			{
				return false;
			}

			var result = value;
			// Each allowed character, digits included, is blanked out, so whatever is left
			// disqualifies the value.
			foreach (var ch in CharactersAllowedInNumber)
			{
				result = result.Replace(ch, ' ');
			}

			// With currency allowed, one leftover non-space character is tolerated if it is a
			// supported symbol: $1,234 leaves $ and passes, while $€1 leaves two characters and
			// fails.
			if (allowCurrencySymbol)
			{
				result = result.Trim();

				// need to handle: '$'
				if (result.Length == 0)
				{
					return true;
				}
				if (result.Length > 1)
				{
					return false;
				}
				return SupportedCurrencySymbols.Contains(result[0]);
			}

			return String.IsNullOrWhiteSpace(result);
		}
		
		/// <summary>
		/// Some simple check to see if the value is a number. Should not be used as a checker of whether a string is valid for a given number format.
		/// </summary>
		public static bool IsPossibleNumber(string value, out string trimmedString)
		{
			// The out value is the untouched input when the value is not numeric or not negative;
			// for -12 or (12) it is 12, which is what culture guessing records.
			if (!IsPossibleNumber(value))
			{
				trimmedString = value;
				return false;
			}
			string l_cleanString;
			trimmedString = (IsNegative(value, out l_cleanString)) ? l_cleanString : value;
			return true;
		}

		public static bool IsNegative(string value, out string trimmedString)
		{
			var trimmedValue = value.Trim();

			// Only a leading minus or ASCII parentheses around the whole text count. The out value
			// is the stripped text whenever such a marker is seen, and the result is true only if
			// that text is still a possible number without a currency symbol.
			if (trimmedValue.StartsWith("-") || (trimmedValue.StartsWith("(") && trimmedValue.EndsWith(")")))
			{
				trimmedString = TrimNegativeNumberString(value);
				return IsPossibleNumber(trimmedString);
			}

			trimmedString = value;
			return false;
		}

		/// <summary>
		/// Removes one leading minus, or enclosing ASCII or fullwidth parentheses. The minus is
		/// checked first, so -(5) yields (5). Trim removes every outer parenthesis, so ((5))
		/// becomes 5. Any other text comes back trimmed.
		/// </summary>
		public static string TrimNegativeNumberString(string value)
		{
			var trimmedValue = value.Trim();

			if (trimmedValue.StartsWith("-"))
			{
				return trimmedValue.Remove(0, 1).Trim();
			}

			if (trimmedValue.StartsWith("(") && trimmedValue.EndsWith(")"))
			{
				return trimmedValue.Trim('(', ')').Trim();
			}

			if (trimmedValue.StartsWith("（") && trimmedValue.EndsWith("）"))
			{
				return trimmedValue.Trim('（', '）').Trim();
			}

			return trimmedValue;
		}

		/// <summary>
		/// Removes one trailing ASCII or fullwidth percent sign and trims the rest, e.g. 12,5 %
		/// becomes 12,5.
		/// </summary>
		public static string TrimPercentageSign(string value)
		{
			var trimmedValue = value.Trim();

			if (trimmedValue.EndsWith("%") || trimmedValue.EndsWith("％"))
			{
				return trimmedValue.Remove(trimmedValue.Length - 1).Trim();
			}

			return trimmedValue;
		}

		/// <summary>
		/// A negated class matching runs of anything other than digits, comma, dot, apostrophe and
		/// whitespace; ClearAndTrimNumber deletes these runs.
		/// </summary>
		private static readonly string regexAllowedNumberCharacters = @"[^0-9,.'\s]+";

		private static string ClearAndTrimNumber(string value)
		{
			if (string.IsNullOrEmpty(value))
			{
				return value;
			}

			return Regex.Replace(value, regexAllowedNumberCharacters, "").Trim();
		}

		public static string PreprocessNumberString(string value)
		{
			// A null input throws here, because Trim is called directly.
			var result = value.Trim();

			foreach (var item in CharactersNeedToBeStandardized)
			{
				result = result.Replace(item.Item1, item.Item2);
			}

			result = TrimPercentageSign(result);

			return result;
		}

		/// <summary>
		/// Two values map when they are almost equal, or when one is the other scaled by a
		/// configured factor in either direction. With a factor of 1000, number1 1500 and number2
		/// 1.5 map because 1500 / 1000 is 1.5.
		/// </summary>
		public static bool NumbersAreMappable(double number1, double number2)
		{
			if (number1.IsAlmostEqual(number2))
			{
				return true;
			}

			foreach (var factor in SupportedUnitsFactors.GetSupportedNumericFactors())
			{
				if (number2.IsAlmostEqual(number1 / factor) || number2.IsAlmostEqual(number1 * factor))
				{
					return true;
				}
			}

			return false;
		}

		public static bool StartsWithSuppotedCurrencySymbol(mshtml.IHTMLTxtRange range, bool keepOriginalRangeLength = true)
		{
			string originalText = range.text;
			if (StartsWithSuppotedCurrencySymbol(originalText))
				return true;

			int textLength = originalText.Length;
			if (textLength == 0)
				return false; // no need to proceed

			// Widens the range one character to the left to find a symbol just before it, e.g. a
			// range holding 100 after a $ becomes $100.
			range.moveStart("character", -1);
			string newText = range.text;
			bool startWithSuppotedCurrencySymbol = StartsWithSuppotedCurrencySymbol(newText);

			// The widening is undone unless a symbol was found and the caller allows the range to
			// grow. A length equal to the original means the move did nothing, so nothing is
			// undone.
			if (((!startWithSuppotedCurrencySymbol) || keepOriginalRangeLength) && (!(newText.Length == textLength)))
				range.moveStart("character", +1);

			return startWithSuppotedCurrencySymbol;
		}

		public static bool StartsWithSuppotedCurrencySymbol(string text)
		{
			// Only the first character is checked, so leading whitespace hides a symbol.
			return !String.IsNullOrEmpty(text) && SupportedCurrencySymbols.Contains(text[0]);
		}

		public static bool EndsWithPercentageSymbol(mshtml.IHTMLTxtRange range, bool keepOriginalRangeLength = true)
		{
			string originalText = range.text;
			if (EndsWithPercentageSymbol(originalText))
				return true;

			int textLength = originalText.Length;
			if (textLength == 0)
				return false; // no need to proceed

			// Widens the range one character to the right, then undoes this on the same terms as
			// the currency check.
			range.moveEnd("character", 1);
			string newText = range.text;
			bool endsWithPercentageSymbol = EndsWithPercentageSymbol(newText);

			if (!(newText.Length == textLength) && (!endsWithPercentageSymbol || keepOriginalRangeLength))
				range.moveEnd("character", -1);

			return endsWithPercentageSymbol;
		}

		public static bool EndsWithPercentageSymbol(string text)
		{
			// Only the ASCII percent sign counts here, unlike TrimPercentageSign, which also
			// accepts the fullwidth form.
			return !String.IsNullOrEmpty(text) && text[text.Length - 1].Equals('%');
		}

		public static bool TryStripCurrencyUnit(mshtml.IHTMLTxtRange range)
		{
			var text = range.text;
			if (StartsWithSuppotedCurrencySymbol(text))
			{
				// Moves the start past the symbol so the range holds only the amount; without a
				// symbol the range is unchanged.
				range.moveStart("character", 1);
				return true;
			}
			return false;
		}
	}
}
