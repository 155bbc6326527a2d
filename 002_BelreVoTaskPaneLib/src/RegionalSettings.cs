using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;

namespace BelreVo.TaskPane.Lib
{
	public static class RegionalSettings
	{
		private static CultureInfo _cultureInfo;

		/// <summary>
		/// Clearing the cached data alone does not refresh the culture this method stores; a fresh
		/// thread is started to read the current regional settings and blocks until it finishes.
		/// </summary>
		public static void UpdateCultureInfo()
		{
			Thread.CurrentThread.CurrentCulture.ClearCachedData();

			//Watch for a thread exception. STA Threads cannot be reused. We need to create a new thread to get the updated CurrentCulture (FB:57717)
			var cultureThread = new Thread(s => { _cultureInfo = Thread.CurrentThread.CurrentCulture; });
			cultureThread.Start();
			cultureThread.Join();
		}

		/// <summary>
		/// Tries numeric, then percent, then currency, then date; the first match wins, so "5" is
		/// always formatted as a number. Unparsed input, or any exception, returns the input
		/// unchanged.
		/// </summary>
		public static string FormatRegionalData(string input, RegionalSettingsOptions options = RegionalSettingsOptions.None)
		{
			try
			{
				UpdateCultureInfo();

				var result = "";

				//get if the input is numeric
				if (TryParseNumeric(input, ref result))
				{
					return result;
				}

				//check if input has percent sign
				if (TryParsePercentNumeric(input, ref result))
				{
					return result;
				}

				//check if the input is a currency type
				if (TryParseCurrency(input, ref result, options))
				{
					return result;
				}

				//check if the input is a date time type
				if (TryParseDate(input, ref result, _cultureInfo))
				{
					return result;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}

			return input;
		}

		public static string FormatRegionalDate(string input)
		{
			try
			{
				// Reuses the cached culture, so regional changes are not picked up here until
				// something calls UpdateCultureInfo.
				if (_cultureInfo == null)
				{
					UpdateCultureInfo();
				}

				var result = "";

				//check if the input is a date time type
				if (TryParseDate(input, ref result, _cultureInfo))
				{
					return result;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}

			return input;
		}

		/// <summary>
		/// The cached culture is used for formatting only when cultureInfo is null, and it may not
		/// be set yet.
		/// </summary>
		public static string FormatDateIntoCultureFormat(string input, CultureInfo cultureInfo)
		{
			var result = "";

			if (TryParseDate(input, ref result, cultureInfo))
			{
				return result;
			}

			return input;
		}

		private static bool IsValidPercentNumber(string input)
		{
			input = input.Trim();
			if (input.EndsWith("%"))
			{
				return true;
			}

			// Accepts an accounting-style negative such as "(5%)".
			if (input.StartsWith("(") && input.EndsWith(")"))
			{
				input = input.Substring(1, input.Length - 2);
				input = input.Trim();
				if (input.EndsWith("%"))
				{
					return true;
				}

			}

			return false;
		}

		private static bool TryParsePercentNumeric(string input, ref string output)
		{
			output = "";
			try
			{
				input = input.Trim();
				if (!IsValidPercentNumber(input))
				{
					return false;
				}

				double result;
				//https://msdn.microsoft.com/en-us/library/12a7a7h3(v=vs.110).aspx
				//TryParse only detects non-Latin digits if the NumberStyles.HexNumber flag is used. Therefore we need to use invariant culture.
				if (double.TryParse(input.Replace("%", ""), NumberStyles.Any, CultureInfo.InvariantCulture, out result))
				{
					// "P" multiplies by 100, so the value is divided first: "12.5%" becomes 0.125
					// and prints as 12.50 % or similar for the culture.
					result = result / 100d;
					output = result.ToString("P", _cultureInfo.NumberFormat);
					return true;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}

			return false;
		}
		
		private static bool TryParseNumeric(string input, ref string output)
		{
			try
			{
				double result;
				//https://msdn.microsoft.com/en-us/library/12a7a7h3(v=vs.110).aspx
				//TryParse only detects non-Latin digits if the NumberStyles.HexNumber flag is used. Therefore we need to use invariant culture.
				if (double.TryParse(input, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
				{
					output = result.ToString("n", _cultureInfo.NumberFormat);
					return true;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}

			return false;
		}

		private static bool TryParseCurrency(string input, ref string output, RegionalSettingsOptions options = RegionalSettingsOptions.None)
		{
			try
			{
				input = input.Trim();

				if (string.IsNullOrEmpty(input))
				{
					return false;
				}

				// Matches any Unicode currency symbol; only the first one found is stripped before
				// parsing.
				var reg = new Regex(@"\p{Sc}");

				var currency = reg.Match(input).Value;
				if (string.IsNullOrEmpty(currency))
				{
					return false;
				}
				
				double result;
				if (double.TryParse(input.Replace(currency, ""), NumberStyles.Currency, new CultureInfo("en-US"), out result))
				{
					// The parenthesis notation is kept as is and the inner value made positive, so
					// "($5)" does not end up with two negative signs.
					if (input.StartsWith("(") && input.EndsWith(")"))
					{
						if (result < 0)
						{
							result *= -1;
						}

						output = "(" + result.ToString("C", _cultureInfo.NumberFormat) + ")";
					}
					else
					{
						output = result.ToString("C", _cultureInfo.NumberFormat);
					}

					// If this setting is selected then retain the user currency symbol
					if (options.Equals(RegionalSettingsOptions.PreserveCurrencySymbol))
					{
						output = output.Replace(_cultureInfo.NumberFormat.CurrencySymbol, currency);
					}
					return true;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}

			return false;
		}
		
		private static bool TryParseDate(string input, ref string output, CultureInfo cultureInfo)
		{

			try
			{
				DateTime result;
				// https://msdn.microsoft.com/en-us/library/bb311038(v=vs.110).aspx
				// https://msdn.microsoft.com/en-us/library/bb530720(v=vs.110).aspx
				// DateTimeFormatInfo.InvariantInfo is used for parsing, so we aren't dependent on OS regional settings
				if (DateTime.TryParse(input, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.NoCurrentDateDefault | DateTimeStyles.AdjustToUniversal, out result))
				{
					// NoCurrentDateDefault leaves a time-only input on DateTime.MinValue's date,
					// which marks it for time-only output.
					output = result.ToString(result.Date.Equals(DateTime.MinValue.Date) ? "t" : "d", (cultureInfo ?? _cultureInfo).DateTimeFormat); // Display only the time t if there is no date part to parse
					return true;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}

			return false;
		}
	}
}
