/*
 * Turns FQL codes and identifiers into Excel =FDS formulas laid out as cell blocks, and splits an
 * =FDS formula's text into prefix, FQL and suffix ranges. GenerateExcelOutput checks CanOutput,
 * then calls GenerateCellRange. GenerateCellRange builds the identifier lists and, for each FQL
 * code, derives a JULIAN date code and a description code before calling AddCellRange.
 * AddCellRange prefetches each result's size to size its blocks, and shares a column cursor and
 * the last seen date list with later calls through ref parameters. The whole layout is built
 * column by column and passed to Flip when the layout is not vertical.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Documents;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// =FDS Mode.
    /// </summary>
    public class EqFdsMode : ExcelModeBase
    {
        /// <summary>
        /// Company name fql code.
        /// </summary>
        public static string CompanyNameCode = "FG_COMPANY_NAME()";

        /// <summary>
        /// Determines whether or not we can cell reference.
        /// </summary>
#pragma warning disable SA1401 // Fields must be private - Change at your own risk
        private bool _canCellReference = true;
#pragma warning restore SA1401 // Fields must be private
     
        /// <summary>
        /// Initializes a new instance of the <see cref="EqFdsMode"/> class.
        /// </summary>
        /// <param name="canCellReference">Whether mode can be cell referenced.</param>
        public EqFdsMode(bool canCellReference)
        {
            this._canCellReference = canCellReference;
        }

        /// <summary>
        /// Leaves _canCellReference at its initializer value of true, so ReferenceType reports
        /// Cell.
        /// </summary>
        public EqFdsMode()
        {
        }

        /// <inheritdoc/>
        public override string ShortName
        {
            get { return "=FDS"; }
        }

        /// <inheritdoc/>
        public override string LongName
        {
            get { return "=FDS"; }
        }

        /// <inheritdoc/>
        public override string UsageName
        {
            get { return "=FDS"; }
        }

        /// <inheritdoc/>
        // Explicit Excel -centric implemention
        public override IExcelOutputRange GenerateExcelOutput(IIdentifierProvider identifierListViewModel, IFormulaProvider formulaWorkspaceViewModel, OptionsViewModel optionsViewModel)
        {
            // The message from CanOutput is not used here; the method only logs and stops.
            string message;
            if (!this.CanOutput(identifierListViewModel, formulaWorkspaceViewModel, out message))
            {
                TPLogger.Error("Identifier required for =FDS mode");
                // A new, empty range is returned instead of null, so callers always get a range
                // object.
                return new ExcelOutputRange();
            }

            IExcelOutputRange output;

            // We use the ScreeUpdating to suppress any flickering that may occur in excel.
            using (new ExcelDisableScreenUpdate(Globals.ExcelApplication))
            {
                // Fills output through an out parameter; the using block ends after the layout is
                // built, whatever GenerateCellRange adds.
                GenerateCellRange(
                    identifierListViewModel,
                    formulaWorkspaceViewModel,
                    optionsViewModel,
                    out output);
            }

            return output;
        }

        /// <summary>
        /// Wraps the text in double quotes without escaping it, so that Excel's Evaluate reads it
        /// as a string literal. Because codes here are Excel-escaped, doubled quotes collapse
        /// during evaluation; for example, FORMULA_DESCRIPTION(""X"") evaluates to
        /// FORMULA_DESCRIPTION("X").
        /// </summary>
        private static string Quote(string text)
        {
            var quoted = new StringBuilder("\"");
            quoted.Append(text);
            quoted.Append("\"");
            return quoted.ToString();
        }

        /// <inheritdoc />
        public override bool IsExcelEscaped
        {
            get
            {
                return true;
            }
        }

        /// <inheritdoc />
        public override bool AllowRealTimeCodes
        {
            get
            {
                // Real-time codes are accepted because GetPrefix sends RTP_ and CC_RTP_ codes to
                // the FDSLIVE function.
                return true;
            }
        }

        /// <inheritdoc />
        public override FormulaListServiceArgs.InsertModeEnum FormulaListMode
        {
            get { return FormulaListServiceArgs.InsertModeEnum.Fql; }
        }

        /// <inheritdoc />
        public override bool SupportsIdentifiers
        {
            get { return true; }
        }

        /// <inheritdoc />
        public override bool SupportsDatesAndHeaders
        {
            get { return true; }
        }

        /// <inheritdoc />
        public override SourceTypes SourceType
        {
            get { return SourceTypes.Fql; }
        }

        /// <summary>
        /// Builds the formula text up to the opening quote of the FQL argument. For example, with
        /// horizontal layout, NaType Zero and identifier A1, the result is =FDSRZ(A1," and with
        /// Custom and a custom NA string of N/A it is =FDSC("N/A",A1," (or =FDSRC( when the layout
        /// is horizontal).
        /// </summary>
        private static string GetPrefix(string identifier, OptionsViewModel options, string code)
        {
            var prefix = new StringBuilder(string.Empty);

            string suffix = string.Empty;

            // The check is case-insensitive through ToUpper. Real-time codes ignore both the
            // layout and the NA options, and a null code takes the standard branch.
            if (code != null && (code.ToUpper().StartsWith("RTP_") || code.ToUpper().StartsWith("CC_RTP_")))
            {
                suffix = "FDSLIVE";
                prefix.Append("=").Append(suffix).Append("(");
            }
            else
            {
                if (options.HorizontalLayout)
                {
                    // The R in FDSR marks horizontal layout; NA letters are appended after it.
                    suffix = "FDSR";
                }
                else
                {
                    suffix = "FDS";
                }

                switch (options.NaType)
                {
                    case OutputFormula.NaValueType.Blank:
                        suffix += "B";

                        prefix.Append("=").Append(suffix).Append("(");
                        break;
                    case OutputFormula.NaValueType.Nothing:
                        suffix += "N";

                        prefix.Append("=").Append(suffix).Append("(");
                        break;
                    case OutputFormula.NaValueType.Zero:
                        suffix += "Z";

                        prefix.Append("=").Append(suffix).Append("(");
                        break;
                    case OutputFormula.NaValueType.Custom:
                        suffix += "C";

                        prefix.Append("=").Append(suffix).Append("(\"");
                        // Doubles each quote inside the custom NA text so it stays a valid Excel
                        // string literal.
                        prefix.Append(options.CustomNaString.Replace("\"", "\"\""));
                        prefix.Append("\",");
                        break;
                    // Default, and any other NaType value, adds no letter.
                    default:
                        prefix.Append("=").Append(suffix).Append("(");
                        break;
                }
            }

            // The identifier is appended as given, so it must already be valid formula text, such
            // as a cell reference or the "" literal that GenerateCellRange supplies when no
            // identifiers are needed.
            prefix.Append(identifier).Append(",").Append("\"");

            return prefix.ToString();
        }

        private static string GetSuffix(OptionsViewModel options)
        {
            // Closes the FQL string literal and the call, then appends TextAfterFormula verbatim,
            // e.g. "*100" gives ")*100.
            return "\")" + options.TextAfterFormula;
        }

        private static string CreateEqFds(string identifier, OptionsViewModel options, string code)
        {
            // Gives, for instance, =FDS(A1,"CODE") when layout is vertical and NaType is Default.
            return GetPrefix(identifier, options, code) + code + GetSuffix(options);
        }

        /// <summary>
        /// Creates the entire cell range.
        /// </summary>
        /// <param name="fqlOutputCode">The fql data code.</param>
        /// <param name="fqlDateOutputCode">The fql date code.</param>
        /// <param name="fqlDescriptionOutputCode">The fql description code.</param>
        /// <param name="fqlCompanyNameOutputCode">The fql company name code.</param>
        /// <param name="identifierOutputs">The identifiers used for output.</param>
        /// <param name="identifierPreviews">The identifiers used for preview.</param>
        /// <param name="optionsViewModel">The options.</param>
        /// <param name="checkPreviousDates">Whether the dates being output need to be checked.</param>
        /// <param name="previousDates">Dates previously calculated.</param>
        /// <param name="col">The current col.</param>
        /// <param name="output">The output range to add to.</param>
        private static void AddCellRange(
            string fqlOutputCode,
            string fqlDateOutputCode,
            string fqlDescriptionOutputCode,
            string fqlCompanyNameOutputCode,
            List<string> identifierOutputs,
            List<string> identifierPreviews,
            OptionsViewModel optionsViewModel,
            bool checkPreviousDates,
            ref List<string> previousDates,
            ref int col,
            ref IExcelOutputRange output)
        {
            // number of rows for dates and headers -- will not exceed 2 (index will exceed 0 to 1)
            int datesHeadersOffset = 0;

            // The company name always takes row 0 and the description takes row 0 or 1, so dates
            // and data start below both.
            if (optionsViewModel.OutputCompanyNames)
            {
                datesHeadersOffset++;
            }

            if (optionsViewModel.OutputItemDescriptions)
            {
                datesHeadersOffset++;
            }

            // Each identifier adds an optional date column, then a data block whose width comes
            // from the prefetch. Header cells go in the first data column, because col is advanced
            // past the date column before them.
            for (int identifier = 0; identifier < identifierOutputs.Count; identifier++)
            {
                string identifierPreview = identifierPreviews[identifier];

                // Evaluating the quoted code yields the unescaped FQL text that the prefetch
                // expects.
                string currentFqlCode = Globals.ExcelApplication.Evaluate(Quote(fqlOutputCode));

                // The return value is ignored; only rows and cols are used, and both are raised to
                // 1 further down when neither is positive.
                FdsXlInterface.TryPrefetchResult(identifierPreview, currentFqlCode, out int rows, out int cols);

                if (optionsViewModel.OutputDates)
                {
                    string currentFqlDate = Globals.ExcelApplication.Evaluate(Quote(fqlDateOutputCode));

                    bool datesMatch = true;

                    int tmpRows;
                    int tmpCols;

                    // If we have we dont have any number formats to check, only check for values.
                    if (checkPreviousDates == false)
                    {
                        // With a single identifier and a single code there is nothing to compare,
                        // so only the prefetch success matters; on failure the stored dates are
                        // cleared.
                        if (FdsXlInterface.TryPrefetchResult(identifierPreview, currentFqlDate, out tmpRows, out tmpCols) == false)
                        {
                            datesMatch = false;
                            previousDates = null;
                        }
                    }
                    else
                    {
                        // We are going to call check for the result as well as the number formats to save us making
                        // two calls to excel per column.
                        object resultFormatClass = null;
                        // This overload also returns the date values themselves, which are
                        // compared with the previous column's dates.
                        if (FdsXlInterface.TryPrefetchResult(identifierPreview, currentFqlDate, out tmpRows, out tmpCols, out resultFormatClass) == false)
                        {
                            datesMatch = false;
                            previousDates = null;
                        }
                        else
                        {
                            List<string> returnedDates = new List<string>();

                            // If we got at least 1 element, try to parse number format..
                            if (tmpRows == 0 || tmpCols == 0)
                            {
                                // An empty date result is never treated as matching.
                                datesMatch = false;
                            }
                            else if (tmpRows == 1 && tmpCols == 1)
                            {
                                // A single cell arrives as a scalar rather than an array.
                                returnedDates.Add(Convert.ToString(resultFormatClass));
                            }
                            else if (resultFormatClass is Object[,] resultFormatArr2D)
                            {
                                // Bounds are read from the array because Excel arrays may not
                                // start at 0; cells are flattened row by row.
                                var bounds0 = resultFormatArr2D.GetUpperBound(0);
                                var bounds1 = resultFormatArr2D.GetUpperBound(1);

                                for (var x = resultFormatArr2D.GetLowerBound(0); x <= bounds0; x++)
                                {
                                    for (var y = resultFormatArr2D.GetLowerBound(1); y <= bounds1; y++)
                                    {
                                        var item = resultFormatArr2D[x, y];
                                        returnedDates.Add(Convert.ToString(item));
                                    }
                                }
                            }
                            else if (resultFormatClass is Object[] resultFormatArr1D)
                            {
                                foreach (var item in resultFormatArr1D)
                                {
                                    returnedDates.Add(Convert.ToString(item));
                                }
                            }

                            // A null or empty list on either side, or a different count, counts as
                            // a change; otherwise every date string must be equal.
                            if (previousDates == null || returnedDates.Count == 0 || previousDates.Count == 0 || previousDates.Count != returnedDates.Count)
                            {
                                datesMatch = false;
                            }
                            else
                            {
                                for (int i = 0; i < previousDates.Count; i++)
                                {
                                    if (previousDates[i] != returnedDates[i])
                                    {
                                        datesMatch = false;
                                        break;
                                    }
                                }
                            }

                            // Stored even on a mismatch, so the next column is compared with these
                            // dates. For example, two identifiers returning the same five dates
                            // give one date column followed by both data blocks.
                            previousDates = returnedDates;
                        }
                    }

                    // A date column is written when no comparison is needed or the dates changed.
                    if (checkPreviousDates == false || datesMatch == false)
                    {
                        // The date count must equal the data row count and form a single column.
                        // For rows 5, tmpRows 5 and tmpCols 1, the date block is 1 wide and 5 high
                        // at row datesHeadersOffset.
                        if (rows > 0 && rows == tmpRows && tmpCols == 1)  // to reject JULIAN on not date element
                        {
                            var outputDateArea = new ExcelOutputArea(col, datesHeadersOffset, 1, rows, CreateEqFds(identifierOutputs[identifier], optionsViewModel, fqlDateOutputCode));

                            // A multi-row date result must be entered as an array formula.
                            if (rows > 1)
                            {
                                outputDateArea.IsArray = true;
                            }
                            else
                            {
                                outputDateArea.IsArray = false;
                            }

                            outputDateArea.NumberFormat = GetNumberFormat(fqlDateOutputCode);
                            outputDateArea.SetStandardWidth = true;
                            output.AddCellBlock(outputDateArea);

                            // Moves the data block and headers one column to the right of the new
                            // date column.
                            col++;
                        }
                    }
                }  

                if (optionsViewModel.OutputCompanyNames)
                {
                    // Skipped when the preview identifier is empty, as in the no-identifier case,
                    // so no company cell is written then.
                    if (string.IsNullOrEmpty(identifierPreview) == false)
                    {
                        string currentFqlCompanyDescription = Globals.ExcelApplication.Evaluate(Quote(fqlCompanyNameOutputCode));
                        string outputCode = string.Empty;
                        if (FdsXlInterface.TryPrefetchResult(identifierPreview, currentFqlCompanyDescription, out int tmpRows, out int tmpCols) != false)
                        {
                            if (tmpRows > 0 && tmpCols > 0)
                            {
                                outputCode = CreateEqFds(identifierOutputs[identifier], optionsViewModel, fqlCompanyNameOutputCode);
                            }
                        }

                        // The cell is added even when the prefetch fails or is empty; its formula
                        // text is then an empty string.
                        var outputCompanyArea = new ExcelOutputArea(col, 0, 1, 1, outputCode);

                        outputCompanyArea.IsArray = false;
                        output.AddCellBlock(outputCompanyArea);
                    }
                }

                if (optionsViewModel.OutputItemDescriptions)
                {
                    string currentFqlDescription = Globals.ExcelApplication.Evaluate(Quote(fqlDescriptionOutputCode));
                    string outputCode = string.Empty;
                    // Sits below the company name row when that row exists.
                    int headerOffset = optionsViewModel.OutputCompanyNames ? 1 : 0;
                    if (FdsXlInterface.TryPrefetchResult(identifierPreview, currentFqlDescription, out int tmpRows, out int tmpCols) != false)
                    {
                        if (tmpRows > 0 && tmpCols > 0)
                        {
                            outputCode = CreateEqFds(identifierOutputs[identifier], optionsViewModel, fqlDescriptionOutputCode);
                        }
                    }

                    // Like the company cell, this is written with empty text when no description
                    // result comes back.
                    var outputDescArea = new ExcelOutputArea(col, headerOffset, 1, 1, outputCode);

                    outputDescArea.IsArray = false;
                    output.AddCellBlock(outputDescArea);
                }

                // Fix 0-val dim to 1 for output special statement.
                // It is safe here because this dimension was collected when we do FdsXlInterface.TryPrefetchResult.
                if (rows < 1 && cols < 1)
                {
                    // A failed or empty prefetch leaves both dimensions at zero; a 1 by 1 block
                    // still lets the formula be written.
                    rows = 1; cols = 1;
                }
                
                // The data block is cols wide and rows high, placed below the header rows.
                var outputArea = new ExcelOutputArea(col, datesHeadersOffset, cols, rows, CreateEqFds(identifierOutputs[identifier], optionsViewModel, fqlOutputCode));
                outputArea.NumberFormat = GetNumberFormat(fqlOutputCode);
                
                // Any result larger than one cell is written as an array formula.
                if (rows > 1 || cols > 1)
                {
                    outputArea.IsArray = true; 
                }
                else
                {
                    outputArea.IsArray = false; 
                }

                output.AddCellBlock(outputArea);

                // For a three-column result, the next identifier starts three columns to the
                // right.
                col += cols;
            }
        }

        /// <summary>
        /// Adds the cell ranges.
        /// </summary>
        /// <param name="identifierProvider">The identifierProvider viewmodel.</param>
        /// <param name="formulaProvider">The fql viewmodel.</param>
        /// <param name="optionsViewModel">The options viewmodel.</param>
        /// <param name="output">The output to generate.</param>
        private static void GenerateCellRange(
            IIdentifierProvider identifierProvider,
            IFormulaProvider formulaProvider,
            OptionsViewModel optionsViewModel,
            out IExcelOutputRange output)
        {
            // Output and preview lists are kept parallel by index; AddCellRange reads both at the
            // same position.
            var outputIds = new List<string>();
            var previewIds = new List<string>();
            if (formulaProvider.RequiresIdentifiers())
            {
                foreach (IdentifierViewModel line in identifierProvider.Identifiers)
                {
                    outputIds.Add(line.Output);
                    previewIds.Add(line.Preview);
                }
            }
            else
            {
                // Without identifiers, a single entry runs the loop once: the output is an empty
                // Excel string literal and the preview is empty.
                outputIds.Add("\"\"");
                previewIds.Add(string.Empty);
            }

            output = new ExcelOutputRange();

            int col = 0;

            List<string> previousDates = null;

            // Date comparison only matters when more than one column group can share the same
            // dates.
            bool checkPreviousDates = previewIds.Count > 1 || formulaProvider.FqlOutput.Count > 1;

            // Codes form the outer loop and identifiers the inner one. col and previousDates carry
            // over between codes, so columns follow on and repeated dates are skipped across code
            // boundaries.
            foreach (string fqlTableCode in formulaProvider.FqlOutput)
            {
                // The dates of the code are requested through JULIAN.
                string jdateCode = "JULIAN(" + fqlTableCode + ".dates)";

                // The description code is built from the escaped FQL code, and Evaluate later
                // unescapes it.
                string fqlDescriptionCode = GenerateFormulaDescriptionFql(fqlTableCode);

                string fqlCompanyNameCode = CompanyNameCode;

                AddCellRange(
                    fqlTableCode,
                    jdateCode,
                    fqlDescriptionCode,
                    fqlCompanyNameCode,
                    outputIds,
                    previewIds,
                    optionsViewModel,
                    checkPreviousDates,
                    ref previousDates,
                    ref col,
                    ref output);
            }

            if (optionsViewModel.VerticalLayout == false)
            {
                // The layout is built as columns, so a non-vertical layout is passed to Flip
                // afterwards.
                output.Flip();
            }
        }

        private static string GetNumberFormat(string fqlCode)
        {
            // Only date codes built as JULIAN(...) get a date format, which is taken from the
            // sidebar setting.
            if (fqlCode.ToUpper().StartsWith("JULIAN("))
            {
                switch (SidebarSettings.DateFormat.Value)
                {          
                    case DateFormatType.MDYYYY:
                        return "M/d/yyyy";
                    case DateFormatType.MMDDYYYY:
                        return "MM/dd/yyyy";
                    case DateFormatType.MMDDYYYY_NEW:
                        return "M/d/yyyy;";
                    case DateFormatType.DDMMYYYY:
                        return "dd/MM/yyyy";
                    case DateFormatType.DMYYYY:
                        return "d/M/yyyy";
                    default:
                        // An unrecognized date setting falls back to MM/dd/yyyy.
                        return "MM/dd/yyyy";
                }
            }

            // Data codes get a two-decimal thousands format only when the decimal setting is on.
            if (SidebarSettings.DecimalFormat.Value)
            {
                return "#,##0.00";
            }

            // Null means this method chooses no number format.
            return null;
        }

        /// <inheritdoc/>
        public override bool CanOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, out string message)
        {
            // The combined case is checked first, so a missing identifier and an incomplete Select
            // formula together produce one message instead of the base class's.
            var identifierRequired = formulaProvider.RequiresIdentifiers() && identifierProvider.HasIdentifiers == false;
            var invalidSelect = formulaProvider.OutputContainsSelectFormula;
            if (identifierRequired && invalidSelect)
            {
                message = Properties.Resources.EqFDSNoIDNoDataMsg;
                return false;
            }

            // The base checks come next: validity, the presence of output, and Select formulas.
            if (base.CanOutput(identifierProvider, formulaProvider, out message) == false)
            {
                return false;
            }

            // Reached only after the base checks pass.
            if (identifierRequired)
            {
                message = Properties.Resources.EqFDSNoIDMsg;
                return false;
            }

            return true;
        }

        /// <inheritdoc/>
        public override ReferenceTypes ReferenceType
        {
            // Cell references depend on the constructor flag, which defaults to true.
            get { return this._canCellReference ? ReferenceTypes.Cell : ReferenceTypes.None; }
        }

        /// <inheritdoc/>
        public override void GetPrefixAndSuffix(OptionsViewModel optionsViewModel, string identifier, string fql, out string prefix, out string suffix)
        {
            // The FQL is passed as the code so that real-time codes get the FDSLIVE prefix here as
            // well.
            prefix = GetPrefix(identifier, optionsViewModel, fql);
            suffix = GetSuffix(optionsViewModel);
        }

        /// <summary>
        /// Generates FQL code to pull formula description.
        /// </summary>
        /// <param name="code">FQL code.</param>
        /// <returns>Returns FQL code generated.</returns>
        private static string GenerateFormulaDescriptionFql(string code)
        {
            // Builds up to three FORMULA_DESCRIPTION calls joined by + "" - "" +. For blocks A and
            // B it returns FORMULA_DESCRIPTION(""A"") + "" - "" + FORMULA_DESCRIPTION(""B""),
            // which becomes FORMULA_DESCRIPTION("A") + " - " + FORMULA_DESCRIPTION("B") once
            // quoted and evaluated.
            FqlCodeParser parser = new FqlCodeParser();
            parser.IsExcelEscaped = true;
            FqlCodeGroup group = parser.ParseFqlCode(code);

            FqlCodeBlockValidator.Validate(group.CodeList, false);

            string ret = "";
            int count = 0;
            foreach (FqlCodeBlock block in group.CodeList)
            {
                // Only FQL code blocks whose names do not start with CC_ are described.
                if (block.IsFqlCode == true && block.Name.StartsWith("CC_") == false)
                {
                    // A block counts if it is called with parentheses or is part of the parsed
                    // code tree.
                    if (block.HasParenthesis == true || group.CodeTree.Contains(block))
                    {
                        if (ret != "")
                        {
                            ret += " + \"\" - \"\" + ";
                        }

                        ret += "FORMULA_DESCRIPTION(\"\"" + block.Name + "\"\")";
                        count++;
                        if (count >= 3)
                        {
                            // Stops after the third description, so long formulas give at most
                            // three.
                            break;
                        }
                    }
                }
            }

            // Returns an empty string when no block qualifies.
            return ret;
        }

        /// <inheritdoc/>
        public override bool ParseTextRange(TextRange textRange, out TextRange eqFdsPrefix, out TextRange fqlPortion, out TextRange eqFdsSuffix, out List<TextRange> hiddenPortions)
        {
            /////////////////////////////////////////////////////////////////////////////////////////////
            //   prefix(like "=FDSC(""") + fqlPortion + suffix(like """)): a valid =FDS expression      //
            // eqFdsPrefix + fqlPortion + eqFdsSuffix:         same to above, only break up its parts  //
            // hiddenPortions:  not used                                                               //
            /////////////////////////////////////////////////////////////////////////////////////////////

            eqFdsPrefix = null;
            fqlPortion = null;
            eqFdsSuffix = null;
            hiddenPortions = null;

            // A null range cannot be split, and all out values stay null.
            if (textRange == null)
            {
                return false;
            }
            
            TextPointer prefixEnd = null, suffixStart = null;

            // `^(\\s*)=(FDS|FDSLIVE)([R]?)([BCNZ]?)(\\(.*\\))([0-9\\+\\-/\\/^\\.*]*)(\\s*)$`
            // Group 1 - ^(\\s*) - any leading spaces, not important
            // Group 2 - =(FDS|FDSLIVE)
            // Group 3 - ([R]?)
            // Group 4 - ([BCNZ]?)
            // Group 5 - (\\(.*\\))
            // Group 6 - ([0-9\\+\\-/\\/^\\.*]*)
            // Group 7 - (\\s*)$ - any trailing spaces; not important
            Regex regex = new Regex(@"^(\s*)=(FDS|FDSLIVE)([R]?)([BCNZ]?)(\(.*\))([0-9\+\-/\/^\.*]*)(\s*)$", RegexOptions.IgnoreCase);

            string text = textRange.Text;
            // The whole text must have the =FDS or =FDSLIVE call shape, letters in any case,
            // optionally followed by arithmetic characters.
            if (regex.Match(text).Success == false)
            {
                return false;
            };

            // Position of commas
            List<int> commaPositions = new List<int>();

            // check if "," is still in its quote pairs:
            Stack<char> firstQuoteMarks = new Stack<char>();

            // Collects commas outside quotes. Only an outermost quote is pushed and only the same
            // character pops it, so a comma inside "..." or '...' is ignored.
            for (int index = 0; index < text.Length; index++)
            {
                if ((text[index] == '"' || text[index] == '\'') )
                {
                    char quote = text[index];
                    if (firstQuoteMarks.Count > 0 && firstQuoteMarks.Peek() == quote)
                    {
                        firstQuoteMarks.Pop();
                    }
                    else if (firstQuoteMarks.Count == 0)
                    {
                        firstQuoteMarks.Push(quote);
                    }
                }

                if (firstQuoteMarks.Count <= 0 && text[index] == ',')
                {
                    commaPositions.Add(index);
                }
            }

            // index of comma before fqlPortion
            int indexBeforeFqlPortion = 1;  // otherwise FDSC

            // The custom NA forms take the NA string as their first argument, so the FQL starts
            // after the second comma. For =FDSC("N/A",A1,"CODE") that is the comma after A1.
            if (text.StartsWith("=FDSC") || text.StartsWith("=FDSRC"))
            {
                indexBeforeFqlPortion = 2;
            }

            // Even in FDS-Custom mode, at least 1 comma should exist
            if (indexBeforeFqlPortion > commaPositions.Count)
            {
                // Too few unquoted commas means the text cannot contain the expected arguments.
                return false;
            }

            /////// Exam prefix (=strings) ending part is consist of {comma + \" + }

            if (text[commaPositions[indexBeforeFqlPortion - 1] + 1] != '"')
            {
                // The FQL argument must begin with a quote right after its comma.
                return false;
            }
            
            // Skips the comma and the opening quote, so the prefix ends just before the FQL text.
            prefixEnd = textRange.Start.GetPositionAtOffset(commaPositions[indexBeforeFqlPortion - 1] + 2);

            /////// Exam suffix (""\)) is consist of {\"\) + postfix})

            // search from the end for the last closing quote and parenthesis.
            int suffixIndex = text.LastIndexOf("\")");
            // The last quote followed by a closing parenthesis marks the suffix, which also covers
            // any trailing arithmetic such as *100.
            if (suffixIndex == -1)
            {
                return false;
            }
            suffixStart = textRange.Start.GetPositionAtOffset(suffixIndex);

            // return value
            if (prefixEnd == null || suffixStart == null)
            {
                // GetPositionAtOffset returns null when an offset falls outside the content.
                return false;
            }

            // The three ranges are adjacent and together span the whole input range.
            eqFdsPrefix = new TextRange(textRange.Start, prefixEnd);
            fqlPortion = new TextRange(prefixEnd, suffixStart);
            eqFdsSuffix = new TextRange(suffixStart, textRange.End);
            return true;
        }
    }
}
