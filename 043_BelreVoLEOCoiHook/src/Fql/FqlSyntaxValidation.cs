using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.Fql
{
	internal static class FqlSyntaxValidation
	{
		// Tokens used to find unmatched single and double quotes.
		public static readonly TokenDefinition<Symbols>[] Tokens = new[]
		{
			// Any text outside of quotes, including escaped quotes.
			new TokenDefinition<Symbols>(@"((\+')|(\-')|(\\')|(\\"")|(?!'|"").)+", Symbols.TS_Symbol, false, RegexOptions.Singleline),

			// Quoted strings
			new TokenDefinition<Symbols>(@"'(?:[^\\']|\\.)*'", Symbols.TS_SingleQuote),
			new TokenDefinition<Symbols>(@"""(?:[^\\""]|\\.)*""", Symbols.TS_DoubleQuote),

			// These are here to match unescaped quotes that are not part of a quoted string
			new TokenDefinition<Symbols>(@"'", Symbols.TS_UnescapedSingle),
			new TokenDefinition<Symbols>(@"""", Symbols.TS_UnescapedDouble)
		};

		// This describes the grammar used to check the validity of an FQL formula
		// All an FQL formula should have is matching quotes.
		public static readonly Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>> ParseTable = new Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>>
		{
			{
				Symbols.S_B, new Dictionary<Symbols, List<Symbols>>
				{
					{
						Symbols.TS_Symbol, new List<Symbols>
						{
							Symbols.TS_Symbol,
							Symbols.S_B
						}
					},

					{
						Symbols.TS_SingleQuote, new List<Symbols>
						{
							Symbols.TS_SingleQuote,
							Symbols.S_B
						}
					},

					{
						Symbols.TS_DoubleQuote, new List<Symbols>
						{
							Symbols.TS_DoubleQuote,
							Symbols.S_B
						}
					},

					{
						Symbols.TS_End, new List<Symbols>{}
					}
				}
			}
		};

		// Quote validation introduces drastically increased processing time, and per our
		// contract should support disabling through the registry.
		private static readonly System.Lazy<bool> ValidationEnabled = new System.Lazy<bool>(IsValidationEnabled, LazyThreadSafetyMode.None);

		/// <summary>
		/// Check to see if validation is enabled and whether or not the input string provided is able to be parsed.
		/// </summary>
		public static bool IsValid(string input)
		{
			try
			{
				// The setting is read only once per process; changing the registry needs a
				// restart.
				if (!ValidationEnabled.Value)
				{
					return true;
				}

				// Enumerating the tokens parses the whole input.
				foreach (var token in Parser.Parse(input, Symbols.S_B, Symbols.TS_End, Tokens, ParseTable))
				{
				}
				// A string that parses completely with no exception counts as valid.
				return true;
			}
			catch (Exception)
			{
				// Any parse exception counts as invalid, which drops the formula from the request.
				return false;
			}
		}

		private static bool IsValidationEnabled()
		{
			try
			{
				var enabled = true;

				if (RegistryHelper.RegistrySettingExists("OfficeIntegration", "EnableFdsSyntaxValidation"))
				{
					Log.Info("Using registry override value for FDS syntax validation");
					enabled = RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "EnableFdsSyntaxValidation", true);
				}

				Log.Info("FDS syntax validation is " + (enabled ? "enabled" : "disabled"));
				return enabled;
			}
			catch (Exception e)
			{
				Log.Error("Error checking if FDS syntax validation is enabled; assuming it is", e);
				// If the setting cannot be read, validation stays on.
				return true;
			}
		}

		public enum Symbols
		{
			TS_Symbol,
			TS_SingleQuote,
			TS_DoubleQuote,
			TS_UnescapedSingle,
			TS_UnescapedDouble,
			TS_End,
			S_B
		}
	}
}
