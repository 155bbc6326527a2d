namespace BelreVo.TaskPane.Panes.Insert
{
	using System.Collections.Generic;
	using System.Text.RegularExpressions;
	using System.Windows.Documents;
	using BelreVo.TaskPane.Lib;
	using BelreVo.TaskPane.Panes.Insert.Properties;
	using BelreVo.TaskPane.Panes.Insert.ViewModels;
	using BelreVo.Utilities.Office.Excel;

	/// <summary>
	/// Specializes the function of the ModeBase class for ActiveField
	/// </summary>
	public abstract class ActiveFieldMode : ModeBase
	{
		public override string ShortName
		{
			get { return "AF"; }
		}

		public override string LongName
		{
			get { return "ActiveField"; }
		}

		public override string UsageName
		{
			get { return "ActiveFieldFql"; }
		}

		public override bool SupportsIdentifiers
		{
			get { return true; }
		}

		public override ReferenceTypes ReferenceType
		{
			get { return ReferenceTypes.Apw; }
		}

		public override bool IsActiveFieldEscaped
		{
			get { return true; }
		}

		/// <summary>
		/// Maps the NA option to the flag appended inside an ActiveField: Blank gives " B", Zero
		/// gives " Z", and Default or any other value adds nothing.
		/// </summary>
		protected string GetNaSuffix(OutputFormula.NaValueType naValueType)
		{
			string naSuffix = "";
			switch (naValueType)
			{
				case OutputFormula.NaValueType.Blank:
					naSuffix += " B";
					break;
				case OutputFormula.NaValueType.Zero:
					naSuffix += " Z";
					break;
				case OutputFormula.NaValueType.Default:
					break;
			}
			return naSuffix;
		}

		/// <summary>
		/// Only Horizontal adds " R"; every other orientation is left unmarked.
		/// </summary>
		protected string GetLayoutSuffix(OutputFormula.OrientationType layout)
		{
			return OutputFormula.OrientationType.Horizontal == layout ? " R" : "";
		}

		/// <summary>
		/// "General" is treated as no format, so no FORMAT clause is emitted for it.
		/// </summary>
		protected string GetFormatString(string formatString)
		{
			return formatString == "General" ? "" : formatString;
		}

		/// <summary>
		/// Builds the text around the FQL, e.g. prefix "&lt;!ID^=" and suffix " B R
		/// FORMAT:0.00!&gt;" for Blank, Horizontal and format "0.00". Double quotes are stripped
		/// from the identifier.
		/// </summary>
		public override void GetPrefixAndSuffix(OptionsViewModel optionsViewModel, string identifier, string fql, out string prefix, out string suffix)
		{
			// <!FDSSTDSHR(MSFT)_PX_LAST^= TOSTR(PX_LAST!0) !>
			prefix = "<!" + identifier.Replace("\"", "") + "^=";
			suffix = GetNaSuffix(optionsViewModel.NaType)
					 + GetLayoutSuffix(optionsViewModel.Orientation);
			var formatSuffix = GetFormatString(optionsViewModel.FormatString);
			// The FORMAT clause is written only when a non-General format is set.
			if (!string.IsNullOrEmpty(formatSuffix)) 
			{
				suffix += " FORMAT:" + formatSuffix;
			}

			// The closing "!>" must come last so the regex in ParseTextRange can find the end of
			// the field.
			suffix += "!>";
		}

		public override SourceTypes SourceType
		{
			get { return SourceTypes.Fql; }
		}

		/// <summary>
		/// Splits an ActiveField into prefix, FQL and suffix ranges. All outputs are null on
		/// failure, and hiddenPortions is always null.
		/// </summary>
		public override bool ParseTextRange(TextRange textRange, out TextRange eqFdsPrefix, out TextRange fqlPortion, out TextRange eqFdsSuffix, out List<TextRange> hiddenPortions)
		{
			eqFdsPrefix = null;
			fqlPortion = null;
			eqFdsSuffix = null;
			hiddenPortions = null;

			if (textRange == null)
			{
				return false;
			}

			var textRangeString = textRange.Text;

			// Active Field has the form: "<" + "!" + "FDSSTDSHR(..." + ["^=" + ["="] + fqlFormula] + [... " !"] + ">"
			// This first regex matchs on the opening and closing brackets to see if it is an AF formula.
			var regexEqFdsAF = new Regex(@"^(\s*)<!(.*)\^=[^\s](.*)!>(\s*)$", RegexOptions.IgnoreCase);

			var matchEqFdsAF = regexEqFdsAF.Match(textRangeString);

			if (!matchEqFdsAF.Success)
			{
				return false;
			}

			// Check if the function can be parsed at all
			var af = new ActiveFieldOutputFormula(textRangeString);
			if (!af.IsValid)
			{
				return false;
			}

			// At this point the index refers to the index in the Text Range,
			// so we can easily create our own sub-text-ranges using the GetPositionAtOffset
			// method.
			int fqlIdx = textRange.Text.IndexOf("^=") + 2;
			int fqlLen = fqlIdx + af.RawFql.Length;

			TextPointer fqlStartTp = textRange.Start.GetPositionAtOffset(fqlIdx, LogicalDirection.Forward);
			TextPointer fqlEndTp = textRange.Start.GetPositionAtOffset(fqlLen, LogicalDirection.Forward);
			// A pointer past the end of the document comes back null, so the split is abandoned.
			if ((fqlStartTp == null) || (fqlEndTp == null))
			{
				return false;
			}

			// Create our output vars
			eqFdsPrefix = new TextRange(textRange.Start, fqlStartTp);
			fqlPortion = new TextRange(fqlStartTp, fqlEndTp);
			eqFdsSuffix = new TextRange(fqlEndTp, textRange.End);
			return true;
		}

		/// <summary>
		/// This version ensures ActiveField specific handling.
		/// </summary>
		/// <param name="formulaProvider">The formula provider.</param>
		/// <param name="identifierProvider">The identifier provider.</param>
		/// <param name="message">The message.</param>
		/// <returns>
		///   <c>true</c> if this instance [can output] the specified formula provider; otherwise, <c>false</c>.
		/// </returns>
		public override bool CanOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, out string message)
		{
			// Base checks run first so that their message takes precedence.
			if (!base.CanOutput(identifierProvider, formulaProvider, out message))
			{
				return false;
			}

			bool needIdButHave0Ids = formulaProvider.RequiresIdentifiers() && !identifierProvider.HasIdentifiers;
			bool containsSelectFunction = formulaProvider.OutputContainsSelectFormula;
			// When a select formula is present, missing identifiers get a more specific message
			// than the general one below.
			if (needIdButHave0Ids && containsSelectFunction)
			{
				message = Resources.ActiveFieldNoIDNoDataMsg;
				return false;
			}

			// This repeats the first base check, so message is reset by the base call before the
			// last check.
			if (!base.CanOutput(identifierProvider, formulaProvider, out message))
			{
				return false;
			}

			if (needIdButHave0Ids)
			{
				message = Resources.ActiveFieldNoIDMsg;
				return false;
			}

			return true;
		}
	}
}
