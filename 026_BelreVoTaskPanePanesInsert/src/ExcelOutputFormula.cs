/*
 * Parses an Excel cell formula into the OutputFormula fields, trying three shapes in order: a ^=
 * formula, a formula that begins with an FDS-family function, and a ^% screening formula. The =FDS
 * path tokenizes the formula with ExcelFormula and reads the function name through GetFdsCodeInfo
 * to get orientation and NA handling. It then splits the top-level arguments with Arguments and
 * checks any trailing text with ParseExtraText. StringValue turns argument tokens into text by
 * joining literal text and evaluating range references in Excel. ArgIndex gives the argument
 * positions, which shift by one when a custom NA argument leads the list.
 */
namespace BelreVo.TaskPane.Panes.Insert
{
	using System;
	using System.Collections.Generic;
	using System.Diagnostics.CodeAnalysis;
	using System.Text.RegularExpressions;
	using BelreVo.TaskPane.Lib;
	using BelreVo.Utilities.Office.Excel;

	/// <summary>
	/// Excel specific formula class
	/// </summary>
	public class ExcelOutputFormula : OutputFormula
	{
		/// <summary>
		/// Being true, this makes ParseFdsFormula reject any formula whose first token is not a
		/// valid FDS function.
		/// </summary>
		private const bool RequireFormulaToBeginWithFdsCode = true;
		private const bool RequireFormulaToConsistOnlyOfFdsCode = false;

		protected ExcelOutputFormula()
		{
		}

		/// <summary>
		/// The first parser that succeeds sets IsValid; a failed =FDS attempt calls Invalidate, but
		/// a later ^% match still sets IsValid back to true.
		/// </summary>
		public ExcelOutputFormula(string excelFormulaString)
		{
			if (TryParseCaratEquals(excelFormulaString)) return;

			if (TryParseEqualsFds(excelFormulaString)) return;

			if (TryParseScreening(excelFormulaString)) return;

			Invalidate("No ^= or =FDS code found in formula");
		}

		/// <summary>
		/// Only =FDS results take their orientation from the array type: vertical and horizontal
		/// arrays override the orientation read from the function name, the other three listed
		/// types keep it, and any unlisted value throws.
		/// </summary>
		public ExcelOutputFormula(string excelFormulaString, ExcelApplication.ArrayType arrayType) : this(excelFormulaString)
		{
			if (Output != OutputType.EqualsFds) return;
			switch (arrayType)
			{
				case ExcelApplication.ArrayType.xlVertical:
					Orientation = OrientationType.Vertical;
					break;
				case ExcelApplication.ArrayType.xlHorizontal:
					Orientation = OrientationType.Horizontal;
					break;
				case ExcelApplication.ArrayType.xl2D:
				case ExcelApplication.ArrayType.xlSingleArrayValue:
				case ExcelApplication.ArrayType.xlArrayUnknown:
					break;
				default:
					throw new ArgumentOutOfRangeException("arrayType");
			}
		}

		private bool TryParseCaratEquals(string input)
		{
			return this.TryParseCarat(input, "=", OutputType.CaretEquals);
		}

		private bool TryParseScreening(string input)
		{
			return this.TryParseCarat(input, "%", OutputType.Screening);
		}

		/// <summary>
		/// Fql and RawFql both receive the same cleaned text, since a caret formula has no separate
		/// raw argument.
		/// </summary>
		private bool TryParseCarat(string input, string caratSuffix, OutputType type)
		{
			OrientationType orientation;
			NaValueType naValue;
			string fql;
			if (IsCaratType(input, caratSuffix, out fql, out orientation, out naValue))
			{
				Fql = fql;
				RawFql = fql;
				Output = type;
				Orientation = orientation;
				NaValue = naValue;
				IsValid = true;
				return true;
			}

			return false;
		}

		private static bool IsCaratType(string input, string caratSuffix, out string fql, out OrientationType orientation, out NaValueType naValue)
		{
			// An empty cleaned result counts as no match, so a caret prefix with nothing usable
			// after it falls through to the next parser.
			fql = FqlFromCaratEqualsFormula(input, caratSuffix, out orientation, out naValue);
			return (!string.IsNullOrEmpty(fql));
		}

		/// <summary>
		/// Tries the =FDS shape first and the caret shape with the given suffix only after that;
		/// the orientation and NA outputs of the caret path are discarded, and a miss on both
		/// returns an empty string.
		/// </summary>
		public static string FqlFromExcelFormula(string input, string caratSuffix)
		{
			OrientationType orientation;
			NaValueType naValue;
			string fql = FqlFromEqualsFds(input);
			if (string.IsNullOrEmpty(fql))
			{
				fql = FqlFromCaratEqualsFormula(input, caratSuffix, out orientation, out naValue);
			}
			return fql;
		}

		private static string FqlFromCaratEqualsFormula(string input, string caratSuffix, out OrientationType orientation, out NaValueType naValue)
		{
			// The defaults are set before the prefix test so the out values are assigned even when
			// the input is rejected.
			orientation = OrientationType.Vertical;
			naValue = NaValueType.Default;

			// Carat equal forumlas must begin with "^="
			string caratPrefix = "^" + caratSuffix;
			// The prefix must sit at position zero, so leading spaces reject the input; for
			// "^=P_PRICE" with suffix "=", CleanFqlString receives "P_PRICE".
			if (!input.StartsWith(caratPrefix))
			{
				return "";
			}

			return FqlFormula.CleanFqlString(input.Substring(caratPrefix.Length), out orientation, out naValue);
		}

		private static string FqlFromEqualsFds(string input)
		{
			ExcelFormula id;
			ExcelFormula fql;
			ExcelFormula customNA;
			FdsCodeInfo info;
			string extraText;
			if (!ParseFdsFormula(input, out info, out id, out fql, out customNA, out extraText))
			{
				return "";
			}
			// Returns the FQL argument flattened by StringValue, so any referenced cells are
			// evaluated.
			return StringValue(fql);
		}

		public struct FdsCodeInfo
		{
			public OrientationType Orientation;
			public NaValueType NaType;
			/// <summary>
			/// Defaults to false, which is what GetFdsCodeInfo leaves in place for a name that does
			/// not match.
			/// </summary>
			public bool Valid;
		}

		private static bool ParseFdsFormula(string input, out FdsCodeInfo info, out ExcelFormula identifier, out ExcelFormula fql, out ExcelFormula customNA, out string extraText)
		{
			ExcelFormula pieces = null;
			identifier = fql = customNA = null;
			extraText = "";
			info = new FdsCodeInfo();

			pieces = new ExcelFormula(input);
			var fdsCodeInfo = new FdsCodeInfo();
			int cursor = 0;
			for (int i = 0; i < pieces.Count; ++i)
			{
				// Only token 0 is ever examined: if it is not a valid FDS function, the loop
				// reaches index 1 and fails here, and a one-token formula leaves info invalid.
				if (RequireFormulaToBeginWithFdsCode && (i > 0))
				{
					TPLogger.Debug("Invalidating formula which does not begin with FDS function.");
					return false;
				}
				ExcelFormulaToken t = pieces[i];
				if (t.Type == ExcelFormulaTokenType.Function)
				{
					fdsCodeInfo = GetFdsCodeInfo(t.Value);
					if (fdsCodeInfo.Valid)
					{
						info = fdsCodeInfo;
						// Next char should be open bracket
						cursor = i + 1;
						info.Valid = true;
						break;
					}
				}
			}

			if (!info.Valid)
			{
				return false;
			}

			bool reachedEndOfFormula;
			int endArgIndex;
			// endArgIndex stays -1 unless a token below the first argument's level is found; in
			// that case no trailing text is read and extraText stays empty.
			var arguments = ExcelOutputFormula.Arguments(pieces, cursor, out reachedEndOfFormula, out endArgIndex);

			// Want to ensure there is no non-sense following the Excel function.
			// It is important to safety (e.g. tempering with Excel function for an attack, queering test results, etc.)
			if (endArgIndex > 0)
			{
				// Reading starts one past the token that closed the argument list.
				if (!ParseExtraText(pieces, endArgIndex + 1, out extraText))
				{
					return false;
				}
			}

			// Only allowing addition/subtraction/multiplication/division/exponentiation
			// nothing fancy. They have to also do it themselves.
			// (e.g. 2 and 3 + 2 are both valid. as is 2./2 or 2/ 2)
			Regex regex = new Regex("^([0-9\\+\\-/\\/^\\.*]*)$", RegexOptions.IgnoreCase);
			// An empty extraText matches, so a formula with nothing after the function passes, and
			// "*2" also passes; cell references and function calls are already refused by
			// ParseExtraText.
			if (!regex.Match(extraText).Success)
			{
				return false;
			}

			bool fdsHasNaArg = info.NaType == NaValueType.Custom;
			// With a custom NA ('C' in the name), three arguments are expected in the order NA,
			// identifier, FQL; otherwise two. Any other count fails, including a count shortened
			// by an empty argument.
			var argIndex = new ArgIndex(fdsHasNaArg);

			// For now a FDS always has two args, ID and FQLformula(formula or HTML)
			if (arguments.Count != argIndex.Count)
			{
				return false;
			}
			identifier = arguments[argIndex.Identifier];
			fql = arguments[argIndex.FqlFormula];
			if (fdsHasNaArg)
			{
				customNA = arguments[argIndex.NA];
			}
			return true;
		}

		private bool TryParseEqualsFds(string input)
		{
			// By defauly assume its one of these
			FdsCodeInfo info = new FdsCodeInfo();
			ExcelFormula id = null;
			ExcelFormula fql = null;
			ExcelFormula customNA = null;
			string extraText;
			if (!ParseFdsFormula(input, out info, out id, out fql, out customNA, out extraText))
			{
				Invalidate("No valid FDS code in formula");
				return false;
			}

			this.Output = OutputType.EqualsFds;
			this.Orientation = info.Orientation;
			this.NaValue = info.NaType;
			var customNaSet = this.NaValue == NaValueType.Custom;
			this.NaCustomString = customNaSet ? StringValue(customNA) : "";
			// TextAfterFormula keeps the arithmetic tail that was checked above, for example "*2".
			this.TextAfterFormula = extraText;

			// If cell is empty then Id might be valid but 0 pieces.
			if (id.Count != 1)
			{
				// Only a single-token identifier is accepted, such as A1 or a quoted ticker;
				// A1&"x" or an empty first argument gives a different token count.
				Invalidate("Identifier argument too complex.");
				return false;
			}

			// Identifier is set first because its setter marks the argument as Text; the range
			// branch below then switches the type to Reference while keeping the evaluated value.
			Identifier = ExcelOutputFormula.StringValue(id);
			ExcelFormulaToken firstToken = id[0];
			if (firstToken.Subtype == ExcelFormulaTokenSubtype.Range)
			{
				IdentifierArgument.Type = ReferenceableArgument.ArgumentType.Reference;
				IdentifierArgument.Reference = firstToken.Value;
				// A range token must also pass IsValidRange before the formula is accepted.
				if (!Globals.ExcelApplication.IsValidRange(firstToken.Value))
				{
					Invalidate("Identifier not valid: " + firstToken.Value);
					return false;
				}
			}
			this.Fql = ExcelOutputFormula.StringValue(fql);
			// Fql holds the evaluated text of the argument, and RawFql holds the argument's
			// formula text as written.
			this.RawFql = fql.Formula;
			this.IsValid = true;
			return true;
		}

		/// <summary>
		/// Joins text tokens verbatim and range tokens through SafeEvaluate; numbers, operators and
		/// other subtypes are dropped. For the tokens "MSFT" and A1, the result is MSFT followed by
		/// A1's evaluated value.
		/// </summary>
		public static string StringValue(ExcelFormula formula)
		{
			string retStr = "";
			foreach (ExcelFormulaToken t in formula)
			{
				switch (t.Subtype)
				{
					case ExcelFormulaTokenSubtype.Text:
						retStr += t.Value;
						break;
					case ExcelFormulaTokenSubtype.Range:
						// The evaluated value is also stored in the token's Tag.
						t.Tag = Globals.ExcelApplication.SafeEvaluate(t.Value);
						retStr += t.Tag;
						break;
					default:
						break;
				}
			}

			return retStr;
		}

		
		/// <summary>
		/// Does nothing more then break down the forumla to a list via ','
		/// Although it supports nested formula, and avoid splitting them
		/// Warning:
		/// This method will not work if the formula is a function call.
		/// (e.g. =SUM(A,B) or SUM(A,B))
		/// </summary>
		protected static List<ExcelFormula> Arguments(ExcelFormula pieces, int firstArgIndex, out bool reachedEndOfFormula, out int endArgIndex)
		{
			// The level of the first argument token is the reference: separators at that level
			// split arguments, and any lower-level token ends the list.
			int firstLevel = pieces[firstArgIndex].Level;
			var args = new List<ExcelFormula>();
			int pieceCount = 0;
			int startWith = firstArgIndex;
			bool processedFirstValue = false;
			bool hitComma = false;
			reachedEndOfFormula = false;
			endArgIndex = -1;

			// The loop stops right after the token that ends the list, so nothing beyond it is
			// consumed here.
			for (int i = firstArgIndex; (i < pieces.Count) && (!processedFirstValue); ++i)
			{
				ExcelFormulaToken t = pieces[i];
				if (t.Level < firstLevel) 
				{
					processedFirstValue = true;
					endArgIndex = i;
				}

				if (t.Type == ExcelFormulaTokenType.Argument && t.Level == firstLevel ) 
				{
					hitComma = true;
				}

				if (i == pieces.Count - 1)
				{
					reachedEndOfFormula = true;
				}

				// A split happens at a same-level separator, at the end of the list or at the last
				// token; the token that triggers the split is not counted in any argument.
				if (hitComma || processedFirstValue || reachedEndOfFormula)
				{
					// An empty slot, such as one between two adjacent separators, adds no
					// argument, so the list can be shorter than the separator count implies.
					if (pieceCount > 0)
					{
						args.Add(pieces.SubFormula(startWith, pieceCount));
					}

					startWith = i + 1;
					pieceCount = 0;
					hitComma = false;
					continue;
				}

				pieceCount++;
			}
			return args;
		}

		protected static bool ParseExtraText(ExcelFormula pieces, int startAtIndex, out string result)
		{
			result = "";
			for (int i = startAtIndex; i < pieces.Count; ++i)
			{
				// Only operand and infix-operator tokens may follow the function; anything else,
				// such as another function, rejects the formula.
				if (pieces[i].Type != ExcelFormulaTokenType.Operand && pieces[i].Type != ExcelFormulaTokenType.OperatorInfix)
				{
					return false;
				}
				result += pieces[i].Value;
			}
			return true;
		}

		// Formats - FDS or FDSR or FDSNR or FDSBR or FDSZR
		public static ExcelOutputFormula.FdsCodeInfo GetFdsCodeInfo(string fdsCode)
		{
			var retVal = new ExcelOutputFormula.FdsCodeInfo();
			// The R for horizontal must come before the NA letter: FDSRZ gives horizontal with
			// zero NA, fdsc gives vertical with custom NA, and FDSLIVE gives vertical with default
			// NA.
			var match = Regex.Match(fdsCode, @"^(FDS|FDSLIVE)([R]?)([BCNZ]?)$", RegexOptions.IgnoreCase);
			if ((retVal.Valid = match.Success))
			{
				retVal.Orientation = match.Groups[2].ToString().Equals("R", StringComparison.OrdinalIgnoreCase)
										 ? OrientationType.Horizontal
										 : OrientationType.Vertical;

				// Upper-casing lets the lower-case letters that the regex allows map through
				// FdsNaValue.
				var naType = match.Groups[3].ToString().ToUpper();
				if (string.IsNullOrEmpty(naType))
				{
					retVal.NaType = NaValueType.Default;
				}
				else
				{
					retVal.NaType = FdsNaValue(naType[0]);
				}
			}
			return retVal;
		}
	}

	/// <summary>
	/// Helper functions for indexing out NA when there might be custom NA
	/// </summary>
	[SuppressMessage("Microsoft.Readability", "SA1600:ElementsMustBeDocumented")]
	public class ArgIndex
	{
		/// <summary>
		/// This is 1 when a custom NA argument occupies slot 0, which shifts the identifier and FQL
		/// indexes up by one.
		/// </summary>
		private readonly int _adjustmentForNa;
		private readonly bool _hasNA;

		public ArgIndex(bool hasCustomNa)
		{
			_hasNA = hasCustomNa;
			_adjustmentForNa = hasCustomNa ? 1 : 0;
		}

		public int NA
		{
			get 
			{ 
				// NA is always slot 0 and exists only with a custom NA argument; reading it
				// otherwise throws.
				if (_adjustmentForNa == 0) throw new InvalidOperationException("NA value not valid if formula has no NA.");
				return 0; 
			}
		}

		public bool HasNA
		{
			get { return _hasNA; }
		}

		public int Identifier
		{
			get { return _adjustmentForNa; }
		}

		public int FqlFormula
		{
			get { return 1 + _adjustmentForNa; }
		}

		/// <summary>
		/// Two arguments without a custom NA and three with it.
		/// </summary>
		public int Count
		{
			get { return 2 + _adjustmentForNa; }
		}
	}
}
